''' <summary>The payment side of HST(): remittances, transfers, batches and series of a history file,
''' behind the rights check on the file. Entity HPENT, user HPUSR, ids 86xxxxx.</summary>
Public Class WMHSTPaymentTests

    ''' <summary>
    ''' There is one right (HPENT, HPX, NULL VCNAME) and three files: 8620001 with VCNAME '' and
    ''' 8620003 with NULL both pass the check in these tests, while 8620002 belongs to HPOTHER and
    ''' serves the refusals. PAYCORRID ties files to remises and transfers, and 8630002/8640003 are
    ''' linked to two files.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM WMRIGHTENTITY WHERE WMREID = 8610001; DELETE FROM WMRIGHTUSER WHERE WMREID = 8610001;
DELETE FROM WMFILE WHERE CORRID BETWEEN 8620001 AND 8620009; DELETE FROM PAYCORRID WHERE IDFIC BETWEEN 8620001 AND 8620009;
DELETE FROM REMISE WHERE IDREMISE IN (8630001, 8630002); DELETE FROM STATUS_REMISE WHERE IDREMISE = 8630001;
DELETE FROM VIR WHERE IDTRSVIR BETWEEN 8640001 AND 8640009; DELETE FROM STATUS_VIR WHERE IDTRSVIR = 8640001;
DELETE FROM BENEF WHERE VPNAME = 'HPENT'; DELETE FROM PAYBATCH WHERE IDBATCH = 8650001; DELETE FROM STATUS_PAYBATCH WHERE IDBATCH = 8650001;
DELETE FROM AP WHERE IDAP = 8660001; DELETE FROM AP_EXEC WHERE IDAP = 8660001; DELETE FROM AP_EXEC_HST WHERE IDAP = 8660001;
INSERT INTO WMRIGHTENTITY (WMREID, VPNAME, VXNAME, VCNAME, PROTOCOLE, CONTRACTMODE) VALUES (8610001, 'HPENT', 'HPX', NULL, 'EBICS', 1);
INSERT INTO WMRIGHTUSER (WMREID, VUNAME) VALUES (8610001, 'HPUSR');
INSERT INTO WMFILE (CORRID, IDFIC, VPNAME, VXNAME, VCNAME, TYPEPTC, CONTRACTMODE) VALUES (8620001, 8620001, 'HPENT', 'HPX', '', 'EBICS', 1),
 (8620002, 8620002, 'HPOTHER', 'HPX', NULL, 'EBICS', 1), (8620003, 8620003, 'HPENT', 'HPX', NULL, 'EBICS', 1);
INSERT INTO PAYCORRID (IDFIC, IDREMISE, IDTRSVIR) VALUES (8620001, 8630001, 8640001), (8620001, 8630001, 8640002), (8620001, 8630002, 8640003),
 (8620002, 8630002, 8640003), (8620003, 8630003, 8640004);
INSERT INTO REMISE (IDREMISE, STATUS, REC_DATE, VUNAME, FULLVUNAME, LIB_REMISE) VALUES (8630001, 4, DATE '2024-02-03', 'U1', 'User One', 'Salaries'),
 (8630002, 5, DATE '2024-02-05', 'U2', 'User Two', 'Suppliers');
INSERT INTO STATUS_REMISE (IDREMISE, STATUS, STATUS_DATE, STATUS_FULLVUNAME, CAUSE) VALUES (8630001, 1, TIMESTAMP '2024-02-03 10:00:00', 'User One', NULL),
 (8630001, 3002, TIMESTAMP '2024-02-03 11:00:00', 'Bank', 'MT019 rejected');
INSERT INTO VIR (IDTRSVIR, IDREMISE, IDBATCH, VIR_TYPE, STATUS, VPNAME, ACCT_FROM, REFERENCE, OP_DATE, AMOUNT, CURRENCY_AMOUNT, PAYE, IS_PAYE_TIERS_OCC, IDTRSOP) VALUES
 (8640001, 8630001, 8650001, 2, 4, 'HPENT', 'FR76001', 'Ref A', DATE '2024-02-04', 100.5, 'EUR', 'Dupont', 0, 7001),
 (8640002, 8630001, 8650001, 2, 4, 'HPENT', 'FR76001', 'Ref B', DATE '2024-02-04', 200.25, 'EUR', 'Martin', 0, 7002),
 (8640003, 8630002, 8650001, 2, 4, 'HPENT', 'FR76002', 'Ref C', DATE '2024-02-06', 5000, 'JPY', 'Dupont', 0, 7003),
 (8640004, 8630003, NULL, 2, 1, 'HPENT', 'FR76002', 'Ref D', DATE '2024-02-06', 1, 'EUR', 'Dupont', 0, 7004);
INSERT INTO STATUS_VIR (IDTRSVIR, STATUS, STATUS_DATE, STATUS_FULLVUNAME, OP_DATE, AMOUNT, CURRENCY_AMOUNT, ACCT_FROM, CAUSE, IDCAUSE) VALUES
 (8640001, 1, TIMESTAMP '2024-02-04 09:00:00', 'User One', DATE '2024-02-04', 100.5, 'EUR', 'FR76001', NULL, NULL),
 (8640001, 3001, TIMESTAMP '2024-02-04 12:00:00', 'Bank', NULL, NULL, NULL, 'FR76001', 'ACK SWIFT nok', 12);
INSERT INTO BENEF (VPNAME, BENEF_NAME, BENEF_COUNTRY, BENEF_BANK_NAME, BENEF_BIC_CODE) VALUES ('HPENT', 'Dupont', 'FR', 'Bank D', 'BNPAFRPP');
INSERT INTO PAYBATCH (IDBATCH, APP_DESC, IMPLEVEL, STATUS, IMPTYPE) VALUES (8650001, 'February run', 2, 4, 'vdom');
INSERT INTO STATUS_PAYBATCH (IDBATCH, STATUS, STATUS_DATE, STATUS_VUNAME, STATUS_FULLVUNAME) VALUES (8650001, 1, TIMESTAMP '2024-02-03 08:00:00', 'U1', 'User One'),
 (8650001, 4, TIMESTAMP '2024-02-03 09:00:00', 'U2', 'User Two');
INSERT INTO AP (IDAP, APTYPE, DATATYPE) VALUES (8660001, 0, 12);
INSERT INTO AP_EXEC (IDAP, IDBATCH, STATUS, ISLOCKBY) VALUES (8660001, 8650001, 2, 'U1');
INSERT INTO AP_EXEC_HST (IDAP, IDBATCH, STATUS, LABEL, DATE_BEGIN, DATE_END, IDJOB) VALUES (8660001, 8650001, 0, 'Send', NULL, NULL, 12),
 (8660001, 8650001, 1, 'Convert', TIMESTAMP '2024-02-03 08:10:00', TIMESTAMP '2024-02-03 08:11:00', 11)")
    End Sub

    ''' <summary>
    ''' Each call builds a fresh facade for HPENT/HPUSR, typed as WMHST so the payment methods bind
    ''' early.
    ''' </summary>
    Private Shared Function Hst() As Global.WEBMONITOR.WMHST
        Return NewFacade("HPENT", "HPUSR").HST()
    End Function

    <Fact>
    Public Sub PayLstHstRm_ListsTheRemittancesOfTheFile()
        ' PAYCORRID links 8620001 to remises 8630001 and 8630002, giving two rows; an empty page
        ' means the first page.
        Dim l_strXml = Hst().PayLstHstRm("8620001", "", "", "10")
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Equal(2, l_strXml.Split("<row>").Length - 1)
        Assert.Contains("<idremise>8630002</idremise><vir_type>2</vir_type><status>5</status><rec_date>02/05/2024</rec_date>", l_strXml)
        Assert.Contains("<lib_remise><![CDATA[Salaries]]>", l_strXml)
        ' A page past the end still comes back, with currentpage 2 and an empty list, rather than
        ' an error.
        Assert.EndsWith("<currentpage>2</currentpage></pagination><lsthstrm></lsthstrm>", Hst().PayLstHstRm("8620001", "", "2", "10"))
        Assert.DoesNotContain("Salaries", Hst().PayLstHstRm("8620001", " AND REMISE.STATUS = 5", "1", "10"))
    End Sub

    <Fact>
    Public Sub PayHstRmStatusList_NewestFirst_SwiftCauseRenamed()
        ' Newest status first. The cause is rewritten before output: 'MT019 rejected' becomes
        ' 'SWIFT rejected', just as 'ACK SWIFT nok' becomes 'SWIFT nok' among the transfer
        ' statuses.
        Assert.Matches("^<srm><item i=""8630001""><sd>02/03/2024 11:00:00</sd><s>3002</s><sf><!\[CDATA\[Bank]]></sf><sc><!\[CDATA\[SWIFT rejected]]></sc></item><item i=""8630001""><sd>02/03/2024 10:00:00</sd><s>1</s>.*</srm>$",
            Hst().PayHstRmStatusList("8620001", "8630001"))
    End Sub

    <Fact>
    Public Sub PayLstHstTrs_PagesTheTransfers_AmountsInTheirCurrency()
        ' The file has three transfers (8640004 belongs to 8620003), so two per page gives
        ' maxpages 2; 8640003, dated 02/06, is on page 1 and 8640001 on page 2. JPY prints with no
        ' decimals (5000) and EUR with two (100.50); the BIC comes from the BENEF row named
        ' Dupont.
        Dim l_strPage1 = Hst().PayLstHstTrs("8620001", "", "1", "2")
        Assert.StartsWith("<type>2</type><pagination><pagesize>2</pagesize><numelmt>3</numelmt><maxpages>2</maxpages>", l_strPage1)
        Assert.Contains("<idtrsvir>8640003</idtrsvir>", l_strPage1)
        Assert.Contains("<amount>5000</amount><currency_amount>JPY</currency_amount>", l_strPage1)
        Assert.Contains("<benef_bic_code><![CDATA[BNPAFRPP]]></benef_bic_code>", l_strPage1)
        Dim l_strPage2 = Hst().PayLstHstTrs("8620001", "", "2", "2")
        Assert.Contains("<idtrsvir>8640001</idtrsvir><status>4</status><acct_from>FR76001</acct_from><reference><![CDATA[Ref A]]></reference><op_date>02/04/2024</op_date><amount>100.50</amount>", l_strPage2)
        Assert.Contains("<idtrsop>7001</idtrsop></row></lsthsttrs>", l_strPage2)
    End Sub

    <Fact>
    Public Sub PayResumeHstBatch_And_PayResumeHstRm_SumTheTransfers()
        ' Batch 8650001 holds 8640001 and 8640002 of remise 8630001 in EUR and also 8640003 in
        ' JPY; the resume gives 1 remise, 2 transfers and 100.5 + 200.25 = 300.75 EUR, leaving the
        ' JPY transfer out.
        Assert.Equal("<type>2</type><resume><nbrm>1</nbrm><nbtrs>2</nbtrs><sum>300.75</sum><cur>EUR</cur></resume>", Hst().PayResumeHstBatch("8650001", "8620001"))
        ' Remise 8630002 holds the single JPY transfer, printed 5000 with no decimals.
        Assert.Equal("<type>2</type><resume><nbtrs>1</nbtrs><sum>5000</sum><cur>JPY</cur></resume>", Hst().PayResumeHstRm("8630002", "8620001"))
    End Sub

    <Fact>
    Public Sub PayHstTrsStatusList_ListsTheStatuses()
        ' The 3001 row's NULL amount prints as an empty element, and the older row carries 100.50
        ' EUR.
        Dim l_strXml = Hst().PayHstTrsStatusList("8640001", "8620001")
        Assert.StartsWith("<strs><row><status>3001</status><status_date>02/04/2024 12:00:00</status_date>", l_strXml)
        Assert.Contains("<amount></amount><acct_from>FR76001</acct_from><cause><![CDATA[SWIFT nok]]></cause><idcause>12</idcause>", l_strXml)
        Assert.Contains("<op_date>02/04/2024</op_date><amount>100.50</amount><currency_amount>EUR</currency_amount>", l_strXml)
        ' A transfer of another history of the user's is not shown through this one.
        Assert.Equal("<strs></strs>", Hst().PayHstTrsStatusList("8640001", "8620003"))
    End Sub

    <Fact>
    Public Sub PayBatchHstList_ListsTheBatchesWithTheirSeries()
        ' The hstap block shows datatype 12 from AP, and s (status 2) and b (the ISLOCKBY user U1)
        ' from AP_EXEC.
        Assert.EndsWith("<numelmt>1</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination><hstbatch><row><idbatch>8650001</idbatch><app_desc><![CDATA[February run]]></app_desc>" &
            "<imptype>vdom</imptype><level>2</level><s>4</s><hstap><datatype>12</datatype><idap>8660001</idap><s>2</s><b>U1</b></hstap></row></hstbatch>", Hst().PayBatchHstList("", "10", "8620001", ""))
        ' A filter that matches no batch drops the <hstbatch> element entirely, whereas a page
        ' past the end keeps an empty one.
        Assert.DoesNotContain("<hstbatch>", Hst().PayBatchHstList("", "10", "8620001", " AND PAYBATCH.STATUS = 9"))
        Assert.EndsWith("<currentpage>2</currentpage></pagination><hstbatch></hstbatch>", Hst().PayBatchHstList("2", "10", "8620001", ""))
    End Sub

    <Fact>
    Public Sub PayBatchHstViewList_ListsTheBatchStatuses()
        ' Batch statuses come newest first, 09:00 before 08:00.
        Assert.Matches("^<idbatch>8650001</idbatch><hstviewbatch><row><s>4</s><date>02/03/2024 09:00:00</date><vuname><!\[CDATA\[U2]]></vuname>.*<row><s>1</s><date>02/03/2024 08:00:00</date>.*</hstviewbatch>$",
            Hst().PayBatchHstViewList("8650001", "8620001"))
    End Sub

    <Fact>
    Public Sub PayEditHstSeries_PutsTheStepsNotStartedLast()
        ' Convert, which has dates and IDJOB 11, comes before Send, which has none, even though
        ' Send's IDJOB 12 is higher; NULL columns print as empty elements.
        Dim l_strXml = Hst().PayEditHstSeries("8660001", "8650001", "", "10", "8620001")
        Assert.Contains("<lsthstap idbatch=""8650001"" idap=""8660001"" s=""2""><row><s>1</s><label><![CDATA[Convert]]></label><dateb>02/03/2024 08:10:00</dateb>", l_strXml)
        Assert.EndsWith("<row><s>0</s><label><![CDATA[Send]]></label><dateb></dateb><datee></datee><rpt></rpt><rj></rj><idjob>12</idjob>" &
            "<idtask></idtask><tasktype></tasktype></row></lsthstap>", l_strXml)
        ' Page 2 is empty but keeps the idbatch, idap and s attributes.
        Assert.EndsWith("<currentpage>2</currentpage></pagination><lsthstap idbatch=""8650001"" idap=""8660001"" s=""2""></lsthstap>", Hst().PayEditHstSeries("8660001", "8650001", "2", "10", "8620001"))
    End Sub

    <Fact>
    Public Sub ExistPayBatch_TellsWhetherATransferOfTheFileIsInABatch()
        ' 8620001's transfers carry IDBATCH 8650001, while 8620003's only transfer, 8640004, has a
        ' NULL IDBATCH.
        Assert.True(Hst().ExistPayBatch("8620001"))
        Assert.False(Hst().ExistPayBatch("8620003"))
    End Sub

    <Fact>
    Public Sub RightsCheck_RefusesAFileOfAnotherEntityOrAUserWithoutRights()
        ' The first bracketed code differs by method ([26006] here, [26016] for ExistPayBatch),
        ' while [26005] and the text are shared.
        Dim l_oEx = Assert.Throws(Of ApplicationException)(Function() Hst().PayLstHstRm("8620002", "", "", "10"))
        Assert.StartsWith("[26006][26005]YOU DO NOT HAVE ENOUGH RIGHT", l_oEx.Message)
        Assert.StartsWith("[26016][26005]YOU DO NOT HAVE ENOUGH RIGHT", Assert.Throws(Of ApplicationException)(Function() Hst().ExistPayBatch("8620002")).Message)
        ' HPNOBODY has no WMRIGHTUSER row, and even a file of its own entity is refused.
        Assert.Contains("YOU DO NOT HAVE ENOUGH RIGHT", Assert.Throws(Of ApplicationException)(Function() NewFacade("HPENT", "HPNOBODY").HST().PayResumeHstRm("8630001", "8620001")).Message)
    End Sub

    <Fact>
    Public Sub Arguments_AreCheckedBeforeAnyQuery()
        ' Each call has exactly one malformed argument: a filter with a semicolon, a non-numeric,
        ' negative or decimal id, an empty id, or a page size that is not a number.
        Dim l_arrCalls As Func(Of Object)() = {
            Function() Hst().PayLstHstRm("8620001", "; DROP TABLE VIR", "", "10"), Function() Hst().PayLstHstTrs("x1", "", "", "10"),
            Function() Hst().PayHstRmStatusList("8620001", ""), Function() Hst().PayResumeHstBatch("8650001", "-1"),
            Function() Hst().PayBatchHstList("1", "all", "8620001", ""), Function() Hst().PayEditHstSeries("8660001", "8650001", "", "10", ""),
            Function() Hst().ExistPayBatch("1.5")}
        For Each l_oCall In l_arrCalls
            ' The message is exactly Invalid Parameter, without the bracketed codes the rights
            ' refusals carry.
            Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(l_oCall).Message)
        Next
    End Sub

End Class
