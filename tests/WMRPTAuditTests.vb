''' <summary>The audits and indicators of REPORT(), on rows of entity RAENT seen by user RAUSR
''' (a second entity RAOTH the user has no right on must stay out).</summary>
Public Class WMRPTAuditTests
    ''' <summary>
    ''' xUnit builds an instance per test, so this shared flag keeps SEED to one run per test
    ''' process; s_oLock makes the check and the set one step if constructors run on several
    ''' threads.
    ''' </summary>
    Private Shared s_blnSeeded As Boolean
    Private Shared ReadOnly s_oLock As New Object

    Public Sub New()
        SyncLock s_oLock
            If s_blnSeeded Then Return
            ' SEED is cut at every semicolon and each statement runs alone, so no value in it may
            ' hold a semicolon; each piece is trimmed and empty pieces are skipped.
            For Each l_strSql In SEED.Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0)
                Sql(l_strSql)
            Next
            s_blnSeeded = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Most tables get rows of RAENT next to rows of RAOTH or other names the user has no right on,
    ''' so each audit can show what stays out. Right 71301 has a NULL VCNAME and 71302 has RACLI;
    ''' the ELEMENTPAY ids hold either a NATURE 1 condition or the column numbers a model prints.
    ''' </summary>
    Private Const SEED As String = "
DELETE FROM WMRIGHTENTITY WHERE WMREID IN (71301,71302); DELETE FROM WMRIGHTUSER WHERE VUNAME='RAUSR'; DELETE FROM AFRIGHTUSER WHERE VUNAME='RAUSR';
DELETE FROM UTILS WHERE VUNAME IN ('RAUSR','RAUSR2'); DELETE FROM ELEMENTPAY WHERE IDFILTER BETWEEN 71301 AND 71399; DELETE FROM HST_TRS WHERE VPNAME IN ('RAENT','RAOTH');
DELETE FROM VIR WHERE IDTRSVIR BETWEEN 71301 AND 71399; DELETE FROM STATUS_VIR WHERE IDTRSVIR BETWEEN 71301 AND 71399; DELETE FROM REMISE WHERE IDREMISE BETWEEN 71301 AND 71399;
DELETE FROM STATUS_REMISE WHERE IDREMISE BETWEEN 71301 AND 71399; DELETE FROM WMFILE WHERE REFTFI BETWEEN 71301 AND 71399; DELETE FROM WMSTATUS_S_TFI WHERE REF_TFI BETWEEN 71301 AND 71399;
DELETE FROM HST_TRF WHERE VPNAME='RAENT'; DELETE FROM AFLISTANOVIR WHERE VPNAME='RAENT'; DELETE FROM AFGRPENTLIST WHERE VPNAMEPRINCI='RAENT'; DELETE FROM VIR_TEMPLATE WHERE VPNAME='RAENT';
DELETE FROM USCPT WHERE VUNAME='RAUSR'; DELETE FROM AUTOACCTRANS WHERE VUNAME='RAUSR'; DELETE FROM AUTOACCMOD WHERE VUNAME='RAUSR'; DELETE FROM BENEF WHERE VPNAME='RAENT'; DELETE FROM CAT_TRANS_PAY WHERE VPNAME='RAENT';
INSERT INTO WMRIGHTENTITY (WMREID,VPNAME,VCNAME,VXNAME,PROTOCOLE,CONTRACTMODE) VALUES (71301,'RAENT',NULL,'RAX1',1,0),(71302,'RAENT','RACLI','RAX1',1,0);
INSERT INTO WMRIGHTUSER (WMREID,VUNAME) VALUES (71301,'RAUSR'),(71302,'RAUSR'); INSERT INTO UTILS (VUNAME,NOM_UTIL,PRENOM_UTIL) VALUES ('RAUSR','Martin','Anne'),('RAUSR2','Durand','Paul');
INSERT INTO HST_TRS (TYPE,DATETIME,VPNAME,VTNAME,FUNCNAME,DESCTRN,VUNAME,PTCLIBRC) VALUES (1,TIMESTAMP '2024-02-03 10:11:12','RAENT','TRS','LOGIN','Login ok','RAUSR','ptc'),
 (2,TIMESTAMP '2024-02-04 08:00:00','RAENT','TRS','SIGN','Signed','RAUSR2',NULL),(3,TIMESTAMP '2024-02-05 08:00:00','RAOTH','TRS','SIGN','Other entity','RAUSR2',NULL);
INSERT INTO VIR (IDTRSVIR,IDREMISE,VPNAME,OP_DATE,REFERENCE,AMOUNT,CURRENCY_AMOUNT,VIR_TYPE) VALUES (71301,71350,'RAENT',DATE '2024-02-03','REF-A',1234.5,'EUR',1),
 (71302,71350,'RAENT',DATE '2024-02-04','REF-B',1000,'JPY',2),(71303,71352,'RAOTH',DATE '2024-02-05','REF-C',5,'EUR',1);
INSERT INTO STATUS_VIR (IDTRSVIR,STATUS_DATE,STATUS,STATUS_VUNAME) VALUES (71301,TIMESTAMP '2024-02-03 11:00:00',3,'RAUSR'),(71302,TIMESTAMP '2024-02-04 12:00:00',4,'RAUSR2'),(71303,TIMESTAMP '2024-02-05 12:00:00',4,'RAUSR2');
INSERT INTO REMISE (IDREMISE,VPNAME,LIB_REMISE,VIR_TYPE) VALUES (71350,'RAENT','Batch A',1),(71352,'RAENT','Batch B',2),(71351,'RAOTH','Batch C',1);
INSERT INTO STATUS_REMISE (IDREMISE,STATUS_DATE,STATUS,STATUS_VUNAME) VALUES (71350,TIMESTAMP '2024-02-03 11:00:00',3,'RAUSR'),(71352,TIMESTAMP '2024-02-06 09:30:00',5,'RAUSR2'),(71351,TIMESTAMP '2024-02-05 12:00:00',4,'RAUSR2');
INSERT INTO WMFILE (REFTFI,VPNAME,VCNAME,VXNAME,TYPEPTC,REFEXT,AMOUNT,NBR_TRANS,DEVREF,CONTRACTMODE,SENS,STATUS) VALUES (71301,'RAENT',NULL,'RAX1',1,'EXT-1',250.75,3,'EUR',0,1,2),
 (71302,'RAENT','RACLI','RAX1',1,'EXT-2',NULL,1,'USD',0,1,3),(71303,'RAOTH',NULL,'RAX1',1,'EXT-3',9,1,'EUR',0,1,2),(71304,'RAENT','RACLI','RAX1',1,'EXT-4',10,1,'EUR',0,1,2);
INSERT INTO WMSTATUS_S_TFI (REF_TFI,STATUS_DATE,STATUS,STATUS_VUNAME) VALUES (71301,TIMESTAMP '2024-02-03 09:00:00',1,'RAUSR'),(71302,NULL,2,'RAUSR2'),(71303,TIMESTAMP '2024-02-03 09:00:00',1,'RAUSR2');
INSERT INTO ELEMENTPAY (IDFILTER,NATURE,SELECTION) VALUES (71301,1,'HST_TRS.FUNCNAME = ''LOGIN'''),(71302,4000,'HST_TRS.DATETIME'),(71302,4008,'HST_TRS.VUNAME'),
 (71303,1,'VIR.CURRENCY_AMOUNT = ''JPY'''),(71304,3004,'VIR.AMOUNT'),(71304,3008,'VIR.REFERENCE'),(71305,1,'REMISE.VIR_TYPE = 2'),(71306,3013,'REMISE.LIB_REMISE'),
 (71306,3009,'STATUS_REMISE.STATUS'),(71307,1,'WMFILE.DEVREF = ''EUR'''),(71308,2000,'WMFILE.REFTFI'),(71308,2014,'WMFILE.AMOUNT');
INSERT INTO HST_TRF (HSTID,VPNAME,VCNAME,VFNAME,NOMDOM,TYPE_PTC,MODETRF,ACCES,TYPE) VALUES (71301,'RAENT',NULL,'RAX1','DOMA',1,0,1,2),(71302,'RAENT','RACLI','RAX1','DOMA',1,0,1,2),(71303,'RAENT','RACLI','RAX1','DOMA',1,0,1,3);
INSERT INTO AFGRPENTLIST (VPNAME,VPNAMEPRINCI) VALUES ('RASUB','RAENT'); INSERT INTO AFRIGHTUSER (WMREID,VUNAME) VALUES (71302,'RAUSR');
INSERT INTO AFLISTANOVIR (AFVPNAME,VPNAME,VXNAME,VCNAME,PROTOCOLE,STATUS) VALUES ('RAENT','RAENT','RAX1','RACLI',1,1),('RASUB','RAENT','RAX1','RACLI',1,1),('RAOTH','RAENT','RAX1','RACLI',1,1),
 ('RAENT','RAENT','RAX1',NULL,1,1),('RAENT','RAENT','RAX1','RACLI',1,2);
INSERT INTO VIR_TEMPLATE (TEMPLATE_NAME,VPNAME,VIR_TYPE,AS_IMPORT,IDCAT,ACTIF,ACCT_FROM,BENEF_NAME) VALUES ('RA-T1','RAENT',1,0,10,1,NULL,NULL),('RA-T2 & Co','RAENT',2,0,10,1,'FR761',NULL),
 ('RA-T3','RAENT',3,0,10,1,'FR999',NULL),('RA-T4','RAENT',4,0,11,1,NULL,NULL),('RA-T5','RAENT',5,0,10,0,NULL,NULL),('RA-T6 & Co','RAENT',6,0,10,1,NULL,'Benef A'),('RA-T7','RAENT',6,0,10,1,NULL,NULL);
INSERT INTO USCPT (VUNAME,COMPTE) VALUES ('RAUSR','FR761'); INSERT INTO AUTOACCTRANS (VUNAME,IDCAT) VALUES ('RAUSR',11); INSERT INTO AUTOACCMOD (VUNAME,VIR_TYPE,TEMPLATE_NAME) VALUES ('RAUSR',6,'RA-T7');
INSERT INTO BENEF (VPNAME,BENEF_NAME) VALUES ('RAENT','Benef A'); INSERT INTO CAT_TRANS_PAY (IDCAT,VPNAME,LIBELLE,TYPETRANS) VALUES (71301,'RAENT','Cat B',2),(71302,'RAENT','Cat A',1),(71303,'RAENT','Cat Z',7)"

    ''' <summary>
    ''' Builds a fresh REPORT facade for RAENT as seen by RAUSR.
    ''' </summary>
    Private Shared Function Rpt() As Global.WEBMONITOR._WMRPT
        Return NewFacade("RAENT", "RAUSR").REPORT()
    End Function

    <Fact>
    Public Sub AuditUsrOnlineBanking_ListsTheUsersEntitiesThroughFilterAndModel()
        ' Without a filter or model, both RAENT rows of HST_TRS count and RAOTH's does not;
        ' 4001BIS carries PTCLIBRC, and the user block names RAUSR2 from UTILS.
        Dim l_strXml As String = Rpt().AuditUsrOnlineBanking("", "1", "10", "", "", 0, 0)
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Contains("<col i=""4000""><![CDATA[02/04/2024 08:00:00]]></col>", l_strXml)
        Assert.Contains("<col i=""4001BIS""><![CDATA[ptc]]></col>", l_strXml)
        Assert.Contains("<row i=""RAUSR2""><n><![CDATA[Durand]]></n>", l_strXml)
        Assert.DoesNotContain("Other entity", l_strXml)
        ' Filter 71301 keeps the LOGIN row; model 71302 prints 4000 then 4008, and the header
        ' reports 4000 as the sort, descending.
        l_strXml = Rpt().AuditUsrOnlineBanking("", "1", "10", "", "", 71301, 71302)
        Assert.StartsWith("<lstfield filedid=""4000"" orderby=""desc""><item i=""4000""/><item i=""4008""/></lstfield><pagination><pagesize>10</pagesize><numelmt>1</numelmt>", l_strXml)
        Assert.Contains("<lstolb><row><col i=""4000""><![CDATA[02/03/2024 10:11:12]]></col><col i=""4008""><![CDATA[RAUSR]]></col></row></lstolb>", l_strXml)
    End Sub

    <Fact>
    Public Sub AuditUsrPayTrs_WritesAmountsInTheirCurrency()
        ' Two RAENT transfers are listed; 1234.5 EUR prints as 1234.50, with status 3 from
        ' STATUS_VIR.
        Dim l_strXml As String = Rpt().AuditUsrPayTrs("", "1", "10", "", "", 0, 0)
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Contains("<col i=""3004""><![CDATA[1234.50]]></col><col i=""3009""><![CDATA[3]]></col>", l_strXml)
        Assert.Contains("<col i=""3003""><![CDATA[02/04/2024]]></col>", l_strXml)
        Assert.DoesNotContain("REF-C", l_strXml)
        ' Filter 71303 keeps the JPY transfer, printed 1000 with no decimals; after the model's
        ' columns come 3004.1 (the currency) and 3005.1 (the id), and no <usrdata> block appears.
        l_strXml = Rpt().AuditUsrPayTrs("", "1", "10", "3004", "asc", 71303, 71304)
        Assert.Contains("<lstusrtrn><row><col i=""3004""><![CDATA[1000]]></col><col i=""3008""><![CDATA[REF-B]]></col><col i=""3004.1""><![CDATA[JPY]]></col><col i=""3005.1""><![CDATA[71302]]></col>", l_strXml)
        Assert.DoesNotContain("<usrdata>", l_strXml)
    End Sub

    <Fact>
    Public Sub AuditUsrPayRm_SortsByTheBatchTotal()
        ' The total counts every transfer of the batch, RAOTH's 5 included.
        Dim l_strXml As String = Rpt().AuditUsrPayRm("", "1", "10", "3015", "asc", 0, 0)
        ' Ascending by total, 71352 (5) comes before 71350, whose 1234.5 EUR and 1000 JPY add as
        ' plain numbers to 2234.5.
        Assert.Matches("<lstusrrm><row><col i=""3014""><!\[CDATA\[71352\]\]>.*<col i=""3015""><!\[CDATA\[5(\.0*)?\]\]>.*<col i=""3015""><!\[CDATA\[2234\.50*\]\]>", l_strXml)
        Assert.Contains("<col i=""3013""><![CDATA[Batch B]]></col>", l_strXml)
        Assert.DoesNotContain("Batch C", l_strXml)
        ' Filter 71305 keeps REMISE.VIR_TYPE 2, which is 71352; its status 5 comes from
        ' STATUS_REMISE, and 3014.1 carries its id after the model's columns.
        l_strXml = Rpt().AuditUsrPayRm("", "1", "10", "", "", 71305, 71306)
        Assert.Contains("<lstusrrm><row><col i=""3009""><![CDATA[5]]></col><col i=""3013""><![CDATA[Batch B]]></col><col i=""3014.1""><![CDATA[71352]]></col></row></lstusrrm>", l_strXml)
    End Sub

    <Fact>
    Public Sub AuditUsrSign_ListsFilesWithTheirStatus()
        ' RAOTH's file 71303 stays out, and 71301 brings its status date 09:00 and its amount
        ' 250.75.
        Dim l_strXml As String = Rpt().AuditUsrSign("", "1", "10", "", "", 0, 0)
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Contains("<col i=""2012""><![CDATA[02/03/2024 09:00:00]]></col>", l_strXml)
        Assert.Contains("<col i=""2014""><![CDATA[250.75]]></col>", l_strXml)
        Assert.DoesNotContain("EXT-3", l_strXml)
        ' 71304 is also RAENT and EUR yet is not listed, and unlike 71301 it has no WMSTATUS_S_TFI
        ' row. The currency column 2015 follows the amount even though model 71308 names only 2000
        ' and 2014.
        l_strXml = Rpt().AuditUsrSign("", "1", "10", "2012", "asc", 71307, 71308)
        Assert.Contains("<numelmt>1</numelmt>", l_strXml)
        Assert.Contains("<lstusrsign><row><col i=""2000""><![CDATA[71301]]></col><col i=""2014""><![CDATA[250.75]]></col><col i=""2015""><![CDATA[EUR]]></col></row></lstusrsign>", l_strXml)
    End Sub

    <Fact>
    Public Sub GetKpiData_CountsHistoryOrCurrentFiles()
        ' 0/1/2 reads the latest HST_TRF row of each file: RACLI's latest is status 3.
        Assert.Equal("<val>1</val>", Rpt().GetKpiData("0", "1", "2"))
        ' Otherwise WMFILE, where a NULL VCNAME never matches a right.
        Assert.Equal("<val>1</val>", Rpt().GetKpiData("0", "1", "3"))
        ' A comma list adds the two counts above: 1 + 1.
        Assert.Equal("<val>2</val>", Rpt().GetKpiData("0", "1", "2,3"))
    End Sub

    <Fact>
    Public Sub GetLinkData_ListsOnlyTheTemplatesAndCategoriesTheUserMayUse()
        ' RA-T1 and RA-T2 & Co are listed, but RA-T3, whose account FR999 is not among RAUSR's
        ' USCPT accounts, and the inactive RA-T5 are not. The ampersand is escaped as &amp; in
        ' <id> but left raw inside the CDATA label.
        Assert.Equal("<row i=""CREAVIR""><link>popup</link><choice><row><srvc><![CDATA[../cgi/isapi.dll/VCPCPFRFRQ?STATUS=CHG&MODELE_LIST=]]></srvc><id>RA-T1</id><label><![CDATA[RA-T1]]></label></row>" &
                     "<row><srvc><![CDATA[../cgi/isapi.dll/VDOMFRFRQ?STATUS=CHG&MODELE_LIST=]]></srvc><id>RA-T2 &amp; Co</id><label><![CDATA[RA-T2 & Co]]></label></row></choice></row>", Rpt().GetLinkData("CREAVIR"))
        ' RA-T6 & Co is offered, while RA-T7, the template in RAUSR's AUTOACCMOD row, is not.
        Assert.Contains("<choice><row><srvc><![CDATA[../cgi/isapi.dll/PRELFRFRQ?STATUS=CHG&MODELE_LIST=]]></srvc><id>RA-T6 &amp; Co</id><label><![CDATA[RA-T6 & Co]]></label></row></choice>", Rpt().GetLinkData("CREAPREL"))
        ' Categories under tabnum=2 come out with Cat A (71302) before Cat B (71301); SEARCHRM
        ' uses tabnum=1 and leaves out Cat Z, whose TYPETRANS is 7.
        Assert.Matches("<id>71302</id><label><!\[CDATA\[Cat A\]\]></label></row><row><srvc><!\[CDATA\[\.\./cgi/isapi\.dll/HVDOMFRQ\?tabnum=2.*<id>71301</id>.*</choice></row>$", Rpt().GetLinkData("SEARCHTRN"))
        Assert.Contains("HVDOMFRQ?tabnum=1&", Rpt().GetLinkData("SEARCHRM"))
        Assert.DoesNotContain("Cat Z", Rpt().GetLinkData("SEARCHRM"))
        ' RELANCECOM has a fixed redirect link and an empty choice list.
        Assert.Contains("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/WMFLOWFRQ?tabnum=1');]]></link><choice></choice>", Rpt().GetLinkData("RELANCECOM"))
        ' Link codes match case-sensitively, so the lowercase code gives an empty string.
        Assert.Equal("", Rpt().GetLinkData("creavir"))
    End Sub

    <Fact>
    Public Sub GetKpiDataByMod_CountsTheEntityAndItsGroup()
        ' Of the AFLISTANOVIR rows with status 1, the two with VCNAME RACLI for RAENT and its
        ' group member RASUB are counted; status 2 has one row.
        Assert.Equal("<val>2</val>", Rpt().GetKpiDataByMod("ANTIFRAUDE", "1"))
        Assert.Equal("<val>1</val>", Rpt().GetKpiDataByMod("ANTIFRAUDE", "2"))
    End Sub

    <Fact>
    Public Sub Audits_PageBySortedField()
        ' One row per page sorted by 4003 ascending puts LOGIN on page 1 and SIGN on page 2, and
        ' no column with an empty index appears.
        Dim l_strXml As String = Rpt().AuditUsrOnlineBanking(" AND HST_TRS.TYPE IN (1,2)", "2", "1", "4003", "asc", 0, 0)
        Assert.Contains("<maxpages>2</maxpages><currentpage>2</currentpage>", l_strXml)
        Assert.Contains("<col i=""4003""><![CDATA[SIGN]]></col>", l_strXml)
        Assert.DoesNotContain("LOGIN", l_strXml)
        Assert.DoesNotContain("<col i="""">", l_strXml)
    End Sub

    <Fact>
    Public Sub Jobs_RefuseMalformedArguments()
        ' An empty page size here gives a [28014]-coded message, while a filter with a semicolon
        ' gives plain Invalid Parameter.
        Assert.StartsWith("[28014]", Assert.Throws(Of ApplicationException)(Function() Rpt().AuditUsrPayTrs("", "1", "", "", "", 0, 0)).Message)
        For Each l_strAudit In {"AuditUsrOnlineBanking", "AuditUsrPayTrs", "AuditUsrPayRm", "AuditUsrSign"}
            ' CallByName calls each audit late-bound by name with the same arguments.
            Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() CallByName(Rpt(), l_strAudit, CallType.Method, "a;b", "1", "10", "", "", 0, 0)).Message)
        Next
        ' An empty status list for GetKpiData, and a non-numeric status or an unknown module for
        ' GetKpiDataByMod, each carry their own code.
        Assert.StartsWith("[28018]", Assert.Throws(Of ApplicationException)(Function() Rpt().GetKpiData("0", "1", "")).Message)
        Assert.StartsWith("[28025]", Assert.Throws(Of ApplicationException)(Function() Rpt().GetKpiDataByMod("ANTIFRAUDE", "x")).Message)
        Assert.StartsWith("[28025]", Assert.Throws(Of ApplicationException)(Function() Rpt().GetKpiDataByMod("OTHER", "1")).Message)
    End Sub
End Class
