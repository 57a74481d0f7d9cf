''' <summary>The transfer history of HST(): entity HSTH, user UHSTH, ids 7309xx.</summary>
Public Class WMHSTHistoryTests
    Private Shared ReadOnly s_strTrace As String = IO.Path.Combine(IO.Path.GetTempPath(), "wmhsthist_trace.txt")

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this reseed runs before each one; the deletes
    ''' come first so that leftover rows never add to the counts, including the extra WMFILE rows
    ''' (caught by VPNAME 'HSTH') and WMSTATUS_S_TFI rows (caught by the 7309xx range) that the
    ''' HstSignByUsr test adds.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM WMRIGHTENTITY WHERE WMREID = 730900; DELETE FROM WMRIGHTUSER WHERE WMREID = 730900;
            DELETE FROM SRVC WHERE VXNAME IN ('SVHIN','SVHOUT'); DELETE FROM HST_TRF WHERE HSTID BETWEEN 730900 AND 730999;
            DELETE FROM COMRELANCE WHERE HSTID BETWEEN 730900 AND 730999; DELETE FROM WMFILE WHERE VPNAME = 'HSTH';
            DELETE FROM WMSTATUS_S_TFI WHERE REF_TFI BETWEEN 730900 AND 730999; DELETE FROM EVENT WHERE IDINT LIKE 'HSTH%';
            DELETE FROM ARC_FIC WHERE ID_ARC = 'HSTHARC1'; DELETE FROM ELEMENTPAY WHERE IDFILTER BETWEEN 730900 AND 730903;
            INSERT INTO WMRIGHTENTITY (WMREID,VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES (730900,'HSTH','SVHIN','CLIH',3,0),(730900,'HSTH','SVHOUT','CLIH',3,0);
            INSERT INTO WMRIGHTUSER (WMREID,VUNAME) VALUES (730900,'UHSTH'); INSERT INTO SRVC (VXNAME,CAT_SERVICE) VALUES ('SVHIN',4),('SVHOUT',1);
            INSERT INTO HST_TRF (HSTID,IDFICVFS,IDFICARCVFS,NUMREQINT,DATETIME,TYPE,TYPE_PTC,MODETRF,ACCES,VPNAME,VCNAME,VFNAME,VBNAME,NOMDOM,SECLIBRC) VALUES
             (730901,730950,'HSTHARC1','HSTHREQ1',TIMESTAMP'2024-02-01 10:00:00',1,3,0,0,'HSTH','CLIH','SVHIN','B1','dom1',NULL),
             (730902,730950,NULL,'HSTHREQ2',TIMESTAMP'2024-02-02 11:00:00',2,3,0,0,'HSTH','CLIH','SVHIN','B1','dom1','ERR2'),
             (730903,730951,NULL,'HSTHREQ3',TIMESTAMP'2024-02-03 12:00:00',1,3,0,0,'HSTH','CLIH','SVHIN','B2','dom2',NULL),
             (730904,730952,NULL,'HSTHREQ4',TIMESTAMP'2024-02-04 13:00:00',1,3,0,1,'HSTH','CLIH','SVHOUT','B1','dom3',NULL);
            INSERT INTO WMFILE (CORRID,REFTFI,IDFIC,VPNAME,VXNAME,VCNAME,TYPEPTC,CONTRACTMODE,SENS,STATUS,STATUS_DATE,AMOUNT,DEVREF,NBR_TRANS) VALUES
             (730960,730910,730950,'HSTH','SVHIN','CLIH',3,0,0,11018,SYSDATE,1250.5,'EUR',3),(730961,730911,730951,'HSTH','SVHIN','CLIH',3,0,0,11020,SYSDATE,100,'JPY',1),
             (730962,730912,730953,'HSTH','SVHIN','CLIH',3,0,0,11021,SYSDATE,7,'EUR',1);
            INSERT INTO WMSTATUS_S_TFI (REF_TFI,STATUS,STATUS_DATE,STATUS_VUNAME) VALUES (730910,11018,SYSDATE,'UHSTH'),(730910,11019,SYSDATE,'UHSTH2'),
             (730911,11020,SYSDATE,'UHSTH'),(730911,11040,SYSDATE,'UHSTH'),(730912,11021,SYSDATE - INTERVAL 1 DAY,'UHSTH');
            INSERT INTO EVENT (IDINT,NOMMODULE,TYPE_EVT,DATETIME_EVT,LIBELLE1) VALUES ('HSTHREQ1','P5CCOM',7,SYSDATE,'exit ok'),
             ('HSTHS1','P5CPDS',8,SYSDATE,'sign 730910 done'),('HSTHS2','P5CPDS',9,SYSDATE,'ref:730910 done');
            INSERT INTO ELEMENTPAY (IDFILTER,SELECTION,NATURE) VALUES (730900,'WMFILE.STATUS = 11018',1),(730901,'WMFILE.REFTFI',2000),(730901,'WMFILE.AMOUNT',2014),(730902,'HST_TRF.ACCES = 1',1),(730903,'WMFILE.AMOUNT',2014),(730903,'WMFILE.DEVREF',2015)")
        ' The archive record and the trace path go in as bound ? parameters because one of them is
        ' binary. HSTHARC1 is the IDFICARCVFS of 730901, so HstCom reads this record for that
        ' transfer, and EXT1 is the reference its retry requests carry.
        Sql("INSERT INTO ARC_FIC (ID_ARC,INFO_COMP) VALUES ('HSTHARC1',?); UPDATE HST_TRF SET NOMFICTRACE = ?, NUMREQEX = 'EXT1' WHERE HSTID = 730901", InfoComp(), s_strTrace)
    End Sub

    ''' <summary>The 120-byte Infos_Complement record: Ansi strings, Int32 aligned on 4 (Pack:=4).</summary>
    Private Shared Function InfoComp() As Byte()
        ' VB declares the upper bound, so 119 gives the 120 bytes the record needs; every byte not
        ' written below stays zero.
        Dim l_arrRec(119) As Byte
        Text.Encoding.ASCII.GetBytes("APPH").CopyTo(l_arrRec, 21)
        l_arrRec(60) = 2
        Text.Encoding.ASCII.GetBytes("PTRONE").CopyTo(l_arrRec, 61)
        Text.Encoding.ASCII.GetBytes("PTRTWO").CopyTo(l_arrRec, 92)
        ' Each pair is (offset, Int32 value), written by BitConverter in the machine's byte order.
        ' The values are distinct, so HstCom's output shows where each lands: 4711 is archnum, the
        ' values 1 to 6 at offsets 36 to 56 come out as nbremrej, nbrecrej, nbremref, nbrem,
        ' nbrecref and nbrec, and 2460344 and 2460345 come out as date1 02/03/2024 and date2
        ' 02/04/2024.
        For Each l_oField In {(32, 4711), (36, 1), (40, 2), (44, 3), (48, 4), (52, 5), (56, 6), (84, 2460344), (112, 2460345)}
            BitConverter.GetBytes(l_oField.Item2).CopyTo(l_arrRec, l_oField.Item1)
        Next
        Return l_arrRec
    End Function

    ''' <summary>
    ''' Each call builds a fresh facade for HSTH/UHSTH; the administrator flag stays True except
    ''' where a test checks the refusal a non-administrator gets.
    ''' </summary>
    Private Shared Function Hst(Optional ByVal p_blnAdmin As Boolean = True) As Object
        Dim l_oPage = NewFacade("HSTH", "UHSTH")
        l_oPage.AdministratingPrivilege = p_blnAdmin
        Return l_oPage.HST()
    End Function

    ''' <summary>
    ''' Contains rather than equality, so the message still passes if it has a prefix before the
    ''' expected text.
    ''' </summary>
    Private Shared Sub Refused(ByVal p_strMessage As String, ByVal p_oCall As Func(Of Object))
        Assert.Contains(p_strMessage, Assert.Throws(Of ApplicationException)(Function() p_oCall()).Message)
    End Sub

    <Fact>
    Public Sub LstSession_ListsTheLastSessionOfEachIncomingOrOutgoingContract()
        ' 730901 and 730902 share SVHIN, bank B1 and domain dom1 a day apart, and only the later
        ' one is listed, while 730903 on B2/dom2 stands alone.
        Dim l_strXml As String = Hst().LstSession("0", "", "")
        Assert.Contains("<col i=""3000""><![CDATA[730903]]></col>", l_strXml)
        Assert.Contains("<col i=""3008""><![CDATA[ ERR2]]></col><col i=""3001""><![CDATA[02/02/2024 11:00:00]]>", l_strXml)
        Assert.DoesNotContain("730901", l_strXml)
        Assert.EndsWith("<relance/></row><admin/></lsthst>", l_strXml)
        Assert.Contains("<![CDATA[730904]]>", Hst().LstSession("1", "3001", "asc"))
        Refused("Invalid Parameter", Function() Hst().LstSession("2", "", ""))
    End Sub

    <Fact>
    Public Sub LstFile_PagesTheFilesThroughASavedFilterAndModel()
        ' With filter and model both 0, all three HSTH files count; EUR amounts get two decimals,
        ' so 1250.5 prints as 1250.50.
        Dim l_strXml As String = Hst().LstFile("", "1", "10", "0", "0", "", "", 0, 0)
        Assert.Contains("<numelmt>3</numelmt>", l_strXml)
        Assert.Contains("<col i=""2014""><![CDATA[1250.50]]></col><col i=""2013""><![CDATA[3]]></col><col i=""2015""><![CDATA[EUR]]></col></row>", l_strXml)
        ' Filter 730900 keeps STATUS 11018, which only 730910 has; model 730901 lists REFTFI then
        ' AMOUNT, and the header reports 2000 as the sort, descending. The hidden columns 2008BIS
        ' (CORRID 730960) and 2010BIS (status) follow the model's own columns.
        l_strXml = Hst().LstFile("", "1", "10", "0", "0", "", "", 730900, 730901)
        Assert.Contains("<lstfield filedid=""2000"" orderby=""desc""><item i=""2000""/><item i=""2014""/></lstfield>", l_strXml)
        Assert.Contains("<col i=""2000""><![CDATA[730910]]></col><col i=""2014""><![CDATA[1250.50]]></col><col i=""2008BIS""><![CDATA[730960]]></col>", l_strXml)
        Assert.EndsWith("<col i=""2010BIS""><![CDATA[11018]]></col></row></lstfile>", l_strXml)
        ' A model that shows the currency beside the amount selects it once.
        Assert.Contains("<col i=""2014""><![CDATA[1250.50]]></col><col i=""2015""><![CDATA[EUR]]></col><col i=""2000BIS"">", Hst().LstFile("", "1", "10", "0", "0", "", "", 0, 730903))
        Refused("Invalid Parameter", Function() Hst().LstFile("1=1; DROP TABLE WMFILE", "1", "10", "0", "0", "", "", 0, 0))
    End Sub

    <Fact>
    Public Sub HstCom_ListsTheTransfersOfAFileWithExitEventsAndSignInfo()
        ' File 730950 is shared by 730901 and 730902, so both rows appear. The EVENT row whose
        ' IDINT equals 730901's NUMREQINT supplies LIBELLE1, and InfoComp's record supplies the
        ' sign block.
        Dim l_strXml As String = Hst().HstCom("730950")
        Assert.Contains("<col i=""HSTID""><![CDATA[730902]]>", l_strXml)
        Assert.Contains("<col i=""LIBELLE1""><![CDATA[exit ok]]></col>", l_strXml)
        Assert.Contains("<app><![CDATA[APPH]]></app><archnum>4711</archnum><nbsign>2</nbsign><name1><![CDATA[PTRONE]]></name1><date1>02/03/2024</date1>", l_strXml)
        Assert.Contains("<date2>02/04/2024</date2><nbrem>4</nbrem><nbrec>6</nbrec><nbremrej>1</nbremrej><nbrecrej>2</nbrecrej><nbremref>3</nbremref><nbrecref>5</nbrecref>", l_strXml)
        Refused("YOU DO NOT HAVE ENOUGH RIGHT", Function() Hst().HstCom("730952"))
    End Sub

    <Fact>
    Public Sub HstSign_ListsTheSignatureStatusesAndEventsOfAFile()
        ' The events have no link to 730910 except the number inside LIBELLE1, once after a space
        ' and once after "ref:", and both are found.
        Dim l_strXml As String = Hst().HstSign("730910")
        Assert.Contains("<col i=""STATUS_VUNAME""><![CDATA[UHSTH2]]>", l_strXml)
        Assert.Contains("sign 730910 done", l_strXml)
        Assert.Contains("ref:730910 done", l_strXml)
        Refused("Invalid Parameter", Function() Hst().HstSign("73a"))
    End Sub

    <Fact>
    Public Sub HstTransfert_PagesTheTransfersThroughASavedFilter()
        ' Four HSTH transfers at three per page give maxpages 2; page 2 in ascending 4001 order
        ' opens on the fourth row, 730904.
        Dim l_strXml As String = Hst().HstTransfert(" AND HST_TRF.VPNAME = 'HSTH'", "2", "3", "4001", "asc", 0)
        Assert.Contains("<numelmt>4</numelmt><maxpages>2</maxpages>", l_strXml)
        Assert.Contains("<hstlist><row><col i=""HSTID""><![CDATA[730904]]>", l_strXml)
        ' Filter 730902 is HST_TRF.ACCES = 1, which only 730904 meets; it has no archive id and
        ' its infosign is empty.
        l_strXml = Hst().HstTransfert(" AND HST_TRF.VPNAME = 'HSTH'", "1", "10", "", "", 730902)
        Assert.Contains("<numelmt>1</numelmt>", l_strXml)
        Assert.Contains("<infosign></infosign></row></hstlist>", l_strXml)
        Refused("Invalid Parameter", Function() Hst().HstTransfert("", "1", "", "", "", 0))
    End Sub

    <Fact>
    Public Sub HstSignByUsr_CountsAndListsTheFilesToSignByPeriod()
        ' Mode -1 gives count;sum over today's files 730910 and 730911: 1250.5 + 100 = 1350.5,
        ' added as plain numbers across currencies.
        Assert.Equal("2;1350.5", CStr(Hst().HstSignByUsr("-1")))
        Dim l_strToday As String = Hst().HstSignByUsr("0")
        ' sign1 and sign2 follow the status rows in order; 730911's two rows are both by UHSTH and
        ' leave sign2 empty.
        Assert.Contains("<row><ref>730910</ref><amount>1250.50</amount><sign1>UHSTH</sign1><sign2>UHSTH2</sign2></row>", l_strToday)
        Assert.Contains("<row><ref>730911</ref><amount>100</amount><sign1>UHSTH</sign1><sign2></sign2></row>", l_strToday)
        Assert.DoesNotContain("730912", l_strToday)
        Assert.Equal("<row><ref>730912</ref><amount>7.00</amount><sign1>UHSTH</sign1><sign2></sign2></row>", CStr(Hst().HstSignByUsr("1")))
        Assert.Contains("730912", Hst().HstSignByUsr("7"))
        Assert.Contains("730911", Hst().HstSignByUsr("14"))
        Assert.Contains("<col i=""REFTFI""><![CDATA[730910]]>", Hst().HstSignByUsr("1-0"))
        ' Read against the "*" slots below, 2-1 is slot 1 seen from day 2, which is one day back,
        ' so only 730912 is listed; 2-9 points past the last slot, 2 + 2, and is refused.
        Assert.Equal(1, Split(Hst().HstSignByUsr("2-1"), "<row>").Length - 1)
        Refused("Period unknown.", Function() Hst().HstSignByUsr("2-9"))
        ' "*": a count a day of this week so far (Monday 1), then one each of the three weeks before, as Oracle reads them (calendar year, ISO week)
        Sql("INSERT INTO WMFILE (REFTFI,VPNAME,AMOUNT,DEVREF) VALUES (730913,'HSTH',1,'EUR'),(730914,'HSTH',1,'EUR'),(730915,'HSTH',1,'EUR');
             INSERT INTO WMSTATUS_S_TFI (REF_TFI,STATUS,STATUS_DATE,STATUS_VUNAME) VALUES (730913,11018,SYSDATE - INTERVAL 7 DAY,'UHSTH'),
             (730914,11018,SYSDATE - INTERVAL 14 DAY,'UHSTH'),(730915,11018,SYSDATE - INTERVAL 21 DAY,'UHSTH'),(730915,11019,SYSDATE - INTERVAL 21 DAY,'UHSTH')")
        Dim l_arrDates As Date() = {Date.Today, Date.Today, Date.Today.AddDays(-1), Date.Today.AddDays(-7), Date.Today.AddDays(-14), Date.Today.AddDays(-21), Date.Today.AddDays(-21)}
        ' Turns Sunday-first DayOfWeek into Monday 1 to Sunday 7: Sunday 0 gives (0+6) Mod 7 + 1 =
        ' 7, and Wednesday 3 gives 9 Mod 7 + 1 = 3.
        Dim l_iDow As Integer = (CInt(Date.Today.DayOfWeek) + 6) Mod 7 + 1
        ' The first l_iDow counts cover today, then each day back to Monday; the next three count
        ' dates that share the calendar year and ISO week of 7, 14 and 21 days back. On a
        ' Wednesday, slots 0 to 2 are days and slots 3 to 5 are weeks.
        Dim l_lstCounts = Enumerable.Range(0, l_iDow).Select(Function(k) l_arrDates.Count(Function(d) d = Date.Today.AddDays(-k))).Concat(
            Enumerable.Range(1, 3).Select(Function(n) l_arrDates.Count(Function(d) d.Year = Date.Today.AddDays(-7 * n).Year AndAlso Globalization.ISOWeek.GetWeekOfYear(d) = Globalization.ISOWeek.GetWeekOfYear(Date.Today.AddDays(-7 * n))))).ToList()
        Assert.Equal($"<hstsignusr dow=""{l_iDow}"">" & String.Concat(l_lstCounts.Select(Function(c, i) $"<cn i=""{i}"">{c}</cn>")) & "</hstsignusr>", CStr(Hst().HstSignByUsr("*")))
        ' The week code of three weeks back lists its two signatures
        Assert.Equal(2, Split(Hst().HstSignByUsr(l_iDow & "-" & (l_iDow + 2)), "<col i=""REFTFI""><![CDATA[730915]]>").Length - 1)
    End Sub

    <Fact>
    Public Sub HstMobileStatus_GivesTheSignersOrTheWholeStatusHistory()
        Assert.Equal("<sign1>UHSTH</sign1><sign2>UHSTH2</sign2>", CStr(Hst().HstMobileStatus("730910", "-1")))
        Dim l_strXml As String = Hst().HstMobileStatus("730910", "730950")
        Assert.StartsWith("<status idsign=""730910"" idcom=""730950""><row><col i=""STATUS""><![CDATA[1]]>", l_strXml)
        ' Four rows: 730910's two status rows plus the two of file 730950, as the transfer-only
        ' call below confirms.
        Assert.Equal(4, Split(l_strXml, "<row>").Length - 1)
        ' The transfer alone: its two statuses
        Assert.Equal(2, Split(CStr(Hst().HstMobileStatus("", "730950")), "<row>").Length - 1)
        Refused("Invalid Parameter", Function() Hst().HstMobileStatus("730910", "-2"))
    End Sub

    <Fact>
    Public Sub RetryRecvAndRetrySend_AskTheTransferServerAndRecordTheRequest()
        SERVERCOMLib.File.Requests.Clear()
        ' Ids come as µREF_n=id pairs; 730999 has no transfer and adds no request.
        Assert.Equal(0, CInt(Hst().RetryRecv("µREF_1=730901µREF_2=730903µREF_3=730999")))
        Assert.Equal(0, CInt(Hst().RetrySend("µREF_1=730901µREF_2=730902")))
        ' A transfer with no external reference is asked with none, not with the one asked before it.
        Assert.Equal({"HSTH/SVHIN/CLIH ref EXT1", "HSTH/SVHIN/CLIH ref ", "HSTH/SVHIN/CLIH ref EXT1", "HSTH/SVHIN/CLIH ref "}, SERVERCOMLib.File.Requests)
        Assert.Equal(4L, CLng(Sql("SELECT COUNT(*) FROM COMRELANCE WHERE HSTID IN (730901,730902,730903) AND LENGTH(CHILDNUMREQINT) = 16")))
        ' A bare id without the µREF_ form returns 1 and, as the final count shows, adds no
        ' COMRELANCE row.
        Assert.Equal(1, CInt(Hst().RetryRecv("730901")))
        Refused("YOU DO NOT HAVE ENOUGH PRIVILEGES.", Function() Hst(False).RetrySend("µREF_1=730902"))
        Refused("Invalid Parameter", Function() Hst().RetryRecv("µREF_1=1 OR 1=1"))
        Assert.Equal(4L, CLng(Sql("SELECT COUNT(*) FROM COMRELANCE WHERE HSTID BETWEEN 730900 AND 730999")))
    End Sub

    <Fact>
    Public Sub SendTrace_GivesTheTraceFileToAdministratorsOnly()
        IO.File.WriteAllText(s_strTrace, "trace of 730901" & vbLf)
        Assert.Equal("trace of 730901" & vbLf, CStr(Hst().SendTrace("730901")))
        Assert.Equal("", CStr(Hst().SendTrace("730902")))
        ' A non-administrator gets the refusal text as the return value, whereas RetrySend throws
        ' it.
        Assert.Equal("YOU DO NOT HAVE ENOUGH PRIVILEGES.", CStr(Hst(False).SendTrace("730901")))
        Refused("Invalid Parameter", Function() Hst().SendTrace(""))
    End Sub
End Class
