''' <summary>The report templates of REPORT(): list, view, select, create, modify, delete, register
''' and the intermediate file, for entity RPTE and user RPTU (rows of another user: RPTX).</summary>
Public Class WMRPTReportTests
    Private Const Form As String = "TRANSPORT_PROTOCOL=https&SERVER_NAME=web&RPTU=tok&RPTASK=Ask &RPTTYPE0=act&RPTTYPE1=stat&RPTTYPE2=pay"

    Public Sub New()
        ' Resets every fixture row of entity RPTE and user RPTU, deleting WMREPORTDATA before the
        ' WMREPORT rows it refers to. RPTU then holds contracts 7301 (entity RPTE, client RPTC1)
        ' and 7302 (entity RPTE2, client RPTC2). Only files 7301 and 7302 fall in February with
        ' status 3; 7302 counts even though it is stamped 23:00 on the last day. File 7304 has
        ' status 4 and 7305 is in March, so the report sums skip both, and 7303 is in GBP while
        ' the entity's only currency is EUR.
        Sql("DELETE FROM WMREPORTDATA WHERE RPTID IN (SELECT RPTID FROM WMREPORT WHERE RPTVPNAME = 'RPTE'); DELETE FROM WMREPORT WHERE RPTVPNAME = 'RPTE';
            DELETE FROM JOBASYNC WHERE VPNAME = 'RPTE'; DELETE FROM WMFILE WHERE VPNAME = 'RPTE'; DELETE FROM DEVISE_REF_WEB WHERE VPNAME = 'RPTE';
            DELETE FROM WMNOTIFGRP WHERE VPNAME = 'RPTE'; DELETE FROM WMRIGHTUSER WHERE VUNAME = 'RPTU'; DELETE FROM WMRIGHTENTITY WHERE WMREID IN (7301, 7302);
            INSERT INTO WMNOTIFGRP (VPNAME, GRPNAME) VALUES ('RPTE', 'GRPA'), ('RPTE', 'GRPB'); INSERT INTO DEVISE_REF_WEB (VPNAME, DEVISE) VALUES ('RPTE', 'EUR');
            INSERT INTO WMRIGHTENTITY (WMREID, VPNAME, PROTOCOLE, VXNAME, VCNAME) VALUES (7301, 'RPTE', 1, 'RPTS1', 'RPTC1'), (7302, 'RPTE2', 2, 'RPTS2', 'RPTC2');
            INSERT INTO WMRIGHTUSER (WMREID, VUNAME) VALUES (7301, 'RPTU'), (7302, 'RPTU');
            INSERT INTO WMFILE (REFTFI, VPNAME, VCNAME, DEVREF, AMOUNT, NBR_TRANS, STATUS, STATUS_DATE) VALUES (7301, 'RPTE', 'RPTC1', 'EUR', 100, 2, 3, {ts '2024-02-05 10:00:00'}),
            (7302, 'RPTE', 'RPTC1', 'EUR', 50, 1, 3, {ts '2024-02-29 23:00:00'}), (7303, 'RPTE', 'RPTC2', 'GBP', 70, 4, 3, {ts '2024-02-06 10:00:00'}),
            (7304, 'RPTE', 'RPTC1', 'EUR', 999, 9, 4, {ts '2024-02-07 10:00:00'}), (7305, 'RPTE', 'RPTC1', 'EUR', 999, 9, 3, {ts '2024-03-01 00:00:00'})")
    End Sub

    Private Shared Function Report(Optional ByVal p_strUser As String = "RPTU") As Object
        ' Builds a new facade for entity RPTE on each call. The user defaults to RPTU, and RPTX is
        ' passed to act as the other user.
        Return NewFacade("RPTE", p_strUser).REPORT()
    End Function

    Private Shared Function Values(ByVal p_strForm As String) As Global.WEBMONITOR.REQUESTDATA
        Values = New Global.WEBMONITOR.REQUESTDATA()
        ' Pairs are split on '&', so no value in these forms can contain '&'.
        For Each l_strPair In p_strForm.Split("&"c)
            ' The key ends at the first '=' and the value is everything after it. Values such as
            ' "µr=5" or "NB_REF_RQ=..." therefore keep their inner '=' signs.
            Values.Add(l_strPair.Split("="c)(0), l_strPair.Substring(l_strPair.IndexOf("="c) + 1))
        Next
    End Function

    ''' <summary>Report "Files" of type 0 over February 2024: amounts and counts by client, status 3, alerts GRPA/GRPB.</summary>
    Private Shared Function CreateFiles(Optional ByVal p_strUser As String = "RPTU") As Integer
        ' Returns the new report id. The dates are given as month/day/year, and listselected keeps
        ' its order 2,1,0.
        Return Report(p_strUser).CreateRpt(Values("RPTTYPE=0&RPTNAME=Files&RPTPERIODCHK=P1&perioddatestart=2/1/2024&perioddateend=2/29/2024&RPTNOTIF=1&GRP1=GRPA&GRP2=GRPB&listselected=2,1,0&RPTSTATUS=3&RPTGRPBY1=13&RPTFMTTYPE=2"))
    End Function

    <Fact>
    Public Sub CreateRpt_LstRptTemplate_ViewRptTemplate_ShowTheUsersReports()
        ' RPTU creates two reports and RPTX creates one, which lets the list and view checks tell
        ' the owners apart.
        Dim l_iId = CreateFiles()
        Report().CreateRpt(Values("RPTTYPE=1&RPTNAME=Stats&RPTPERIODCHK=P2&RPTPERIODTYPE=2&ELMNTMESURE=1&RPTGRPBY3=31&RPTFMTTYPE1=1"))
        CreateFiles("RPTX")
        ' P1 is stored as RPTPERIODCHK 0, and the form dates come back as February 1 to 29, 2024.
        Assert.Equal("GRPA|GRPB|0|2024-02-01|2024-02-29", CStr(Sql("SELECT RPTALERT1 || '|' || RPTALERT2 || '|' || RPTPERIODCHK || '|' || TO_CHAR(RPTDATEBEGIN, 'YYYY-MM-DD') || '|' || TO_CHAR(RPTDATEEND, 'YYYY-MM-DD') FROM WMREPORT WHERE RPTID = ?", l_iId)))
        Dim l_strList As String = Report().LstRptTemplate("1", "10")
        ' Only RPTU's two reports are counted; the one made by RPTX is not.
        Assert.Contains("<numelmt>2</numelmt>", l_strList)
        ' A list row carries the first group-by (13) and the format type (2). The second group-by
        ' is empty because the form gave none.
        Assert.Contains("<col i=""RPTNAME""><![CDATA[Files]]></col><col i=""RPTTYPE""><![CDATA[0]]></col><col i=""FIRSTGRPBY""><![CDATA[13]]></col><col i=""SECGRPBY""><![CDATA[]]></col><col i=""FMTTYPE""><![CDATA[2]]></col>", l_strList)
        Assert.Contains("[Stats]", l_strList)
        ' An empty ADDRPT view still lists the entity's notification groups GRPA and GRPB, with no
        ' saved values.
        Assert.Contains("<lstnotif><item><![CDATA[GRPA]]></item><item><![CDATA[GRPB]]></item></lstnotif><values></values>", Report().ViewRptTemplate("ADDRPT", ""))
        Dim l_strView As String = Report().ViewRptTemplate("MODRPT", l_iId.ToString())
        Assert.Contains("<listselected><![CDATA[2,1,0]]></listselected><rptstatus>3</rptstatus><rptgrpby1>13</rptgrpby1><rptfmttype>2</rptfmttype>", l_strView)
        ' RPTX gets no saved criteria when opening RPTU's report.
        Assert.DoesNotContain("<listselected>", Report("RPTX").ViewRptTemplate("MODRPT", l_iId.ToString()))
    End Sub

    <Fact>
    Public Sub ModifRpt_ReplacesTheReportAndItsCriteria()
        Dim l_iId = CreateFiles()
        ' Modifying with P2 and period type 1 replaces the whole report row.
        Report().ModifRpt(Values("rptid=" & l_iId & "&RPTTYPE=0&RPTTITLE=T&RPTPERIODCHK=P2&RPTPERIODTYPE=1&listselected=4&RPTGRPBY1=10"))
        ' The title is set, P2 is stored as 1 and the notification flag is 0. The alert and begin
        ' date, which the form no longer carries, come back empty.
        Assert.Equal("T|1|1|0|", CStr(Sql("SELECT RPTTITLE || '|' || RPTPERIODCHK || '|' || RPTPERIODTYPE || '|' || RPTNOTIFCHK || '|' || RPTALERT1 || RPTDATEBEGIN FROM WMREPORT WHERE RPTID = ?", l_iId)))
        ' The old criteria are gone and only the two new ones remain. listselected is stored as
        ' text and RPTGRPBY1 as a short, so NVL reads whichever column is filled.
        Assert.Equal("listselected=4,RPTGRPBY1=10", CStr(Sql("SELECT GROUP_CONCAT(RPTDATANAME || '=' || NVL(TVARCHAR, TSHORT) ORDER BY RPTDATANAME) FROM WMREPORTDATA WHERE RPTID = ?", l_iId)))
        ' An unknown period value is refused on modify as well.
        Assert.Contains("Unknown Period.", Assert.Throws(Of ApplicationException)(Sub() Report().ModifRpt(Values("rptid=" & l_iId & "&RPTTYPE=0&RPTPERIODCHK=P3"))).Message)
        ' A payment report measured by an amount left empty keeps its currency alone.
        Report().ModifRpt(Values("rptid=" & l_iId & "&RPTTYPE=2&RPTTITLE=T&RPTPERIODCHK=P2&RPTPERIODTYPE=1&ELMNTMESUREPAY=3&AMOELMNTMESU3=&CURRELMNTMESU3=EUR"))
        ' The empty AMOELMNTMESU3 field writes no row, so only the measure and its currency
        ' remain.
        Assert.Equal("CURRELMNTMESU3=EUR,ELMNTMESUREPAY=3", CStr(Sql("SELECT GROUP_CONCAT(RPTDATANAME || '=' || TVARCHAR ORDER BY RPTDATANAME) FROM WMREPORTDATA WHERE RPTID = ?", l_iId)))
    End Sub

    <Fact>
    Public Sub RptSelect_ListsTheValuesTheUserMayChoose()
        ' Type 10 lists the entities of RPTU's contracts, RPTE2 before RPTE, two in total on one
        ' page.
        Assert.Contains("<numelmt>2</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination><list><item><id><![CDATA[RPTE2]]></id></item><item><id><![CDATA[RPTE]]></id></item></list>", Report().RptSelect("10", "1", "10", "", "1"))
        ' Type 13 lists clients, narrowed to those starting with the given prefix.
        Assert.Contains("<list><item><id><![CDATA[RPTC1]]></id></item></list>", Report().RptSelect("13", "1", "10", "RPTC1", "0"))
        ' Partners (50) and banks (51) by ENTITE.TYPE_PARTENAIRE, narrowed by the prefix
        Sql("DELETE FROM ENTITE WHERE VPNAME LIKE 'RPT%'; INSERT INTO ENTITE (VPNAME, TYPE_PARTENAIRE) VALUES ('RPTC1', 0), ('RPTC2', 0), ('RPTE', 1), ('RPTE2', 1)")
        ' Code 50 lists partners (TYPE_PARTENAIRE 0), and the prefix RPTC2 leaves one.
        Assert.Contains("<list><item><id><![CDATA[RPTC2]]></id></item></list>", Report().RptSelect("50", "1", "10", "RPTC2", "0"))
        ' Code 51 lists banks (TYPE_PARTENAIRE 1), narrowed to RPTE2.
        Assert.Contains("<list><item><id><![CDATA[RPTE2]]></id></item></list>", Report().RptSelect("51", "1", "10", "RPTE2", "0"))
    End Sub

    <Fact>
    Public Sub DelRpt_DeletesTheListedOrAllButTheRemovedOfTheUsersReports()
        ' Ids 0 to 2 belong to RPTU and id 3 to RPTX.
        Dim l_arrIds = {CreateFiles(), CreateFiles(), CreateFiles(), CreateFiles("RPTX")}
        ' Deletes id 0. Id 3 is RPTX's report and survives. The call is expected to return False.
        Assert.False(Report().DelRpt(Values("NB_REF=µr=" & l_arrIds(0) & "µr=" & l_arrIds(3))))
        ' The NB_REF_RQ value is read from the list output and passed back, as the "ALL" form
        ' needs it.
        Dim l_strRq As String = Text.RegularExpressions.Regex.Match(Report().LstRptTemplate("1", "10"), "<nb_ref_rq><!\[CDATA\[([^\]]*)").Groups(1).Value
        ' "ALL" minus the removed id 2 leaves only id 1 of RPTU's remaining reports to delete.
        Report().DelRpt(Values("NB_REF_ALL=ALL&NB_REF_RMV=µr=" & l_arrIds(2) & "&NB_REF_RQ=" & l_strRq))
        ' Id 2 was excluded from deletion and id 3 belongs to RPTX, so these two are what remains.
        Assert.Equal(l_arrIds(2) & "," & l_arrIds(3), CStr(Sql("SELECT GROUP_CONCAT(RPTID ORDER BY RPTID) FROM WMREPORT WHERE RPTVPNAME = 'RPTE'")))
    End Sub

    <Fact>
    Public Sub RegisterRpt_QueuesOneJobPerListedOrAllButTheRemovedReports()
        Dim l_arrIds = {CreateFiles(), CreateFiles(), CreateFiles("RPTX")}
        ' Queues id 0. Id 2 is RPTX's report and is not queued for RPTU.
        Report().RegisterRpt(Values("NB_REF=µr=" & l_arrIds(0) & "µr=" & l_arrIds(2) & "&" & Form))
        Dim l_strRq As String = Text.RegularExpressions.Regex.Match(Report().LstRptTemplate("1", "10"), "<nb_ref_rq><!\[CDATA\[([^\]]*)").Groups(1).Value
        ' "ALL" minus id 0 queues only id 1.
        Report().RegisterRpt(Values("NB_REF_ALL=ALL&NB_REF_RMV=µr=" & l_arrIds(0) & "&NB_REF_RQ=" & l_strRq & "&" & Form))
        ' The description joins RPTASK "Ask " with RPTTYPE0 "act" for type 0, then " - " and the
        ' report name. SERVER_PORT is empty because the form has none. Rows are sorted by request
        ' length and then by text.
        Assert.Equal($"Ask act - Files|:/FNFRS?cmd=GENRPT&RPTID={l_arrIds(0)}&TRANSPORT_PROTOCOL=https&SERVER_PORT=&RPTU=tok&SERVER_NAME=web&RPTTYPE=0;" &
                     $"Ask act - Files|:/FNFRS?cmd=GENRPT&RPTID={l_arrIds(1)}&TRANSPORT_PROTOCOL=https&SERVER_PORT=&RPTU=tok&SERVER_NAME=web&RPTTYPE=0",
                     CStr(Sql("SELECT GROUP_CONCAT(DESCRIPTION || '|' || HTTPREQUEST ORDER BY LENGTH(HTTPREQUEST), HTTPREQUEST SEPARATOR ';') FROM JOBASYNC WHERE VPNAME = 'RPTE' AND VUNAME = 'RPTU'")))
        ' A non-numeric id in NB_REF is refused with error 28008 rather than run.
        Assert.Contains("[28008]Invalid numeric value", Assert.Throws(Of ApplicationException)(Sub() Report().RegisterRpt(Values("NB_REF=µr=1) OR (1=1&" & Form))).Message)
    End Sub

    <Fact>
    Public Sub GenIntermediateFile_WritesTheReportsRowsAndHandsBackItsSettings()
        Dim l_strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "WMRPTReportTests.xml")
        Dim l_strFormat As String = "", l_strType As String = "", l_strAlert1 As String = "", l_strAlert2 As String = "", l_strName As String = ""
        ' The last five arguments are filled from the stored report: format, type, both alerts and
        ' name.
        Report().GenIntermediateFile(l_strFile, CreateFiles().ToString(), l_strFormat, l_strType, l_strAlert1, l_strAlert2, l_strName)
        Assert.Equal("2|0|GRPA|GRPB|Files", String.Join("|", l_strFormat, l_strType, l_strAlert1, l_strAlert2, l_strName))
        Dim l_strXml As String = IO.File.ReadAllText(l_strFile)
        ' RPTC1's sum starts with 150, from files 7301 (100) and 7302 (50).
        Assert.Contains("<rptgrpby1>13</rptgrpby1><rptfmttype>2</rptfmttype></values><period><begin>2024-02-01</begin><end>2024-02-29</end></period><lstrow>" &
            "<row><col i=""RPTGRPBY1""><![CDATA[RPTC1]]></col><col i=""SAMOUNT""><![CDATA[150", l_strXml)
        ' RPTC1 has 2 files and 3 transactions (2 + 1). RPTC2's only file is in GBP and its sum
        ' starts with 0.
        Assert.Contains("<col i=""NBRFILE""><![CDATA[2]]></col><col i=""NBRTRS""><![CDATA[3]]></col></row><row><col i=""RPTGRPBY1""><![CDATA[RPTC2]]></col><col i=""SAMOUNT""><![CDATA[0", l_strXml)
        ' GBP is not among the entity's currencies, so it is listed under devncv.
        Assert.EndsWith("</lstrow><devncv><row><col i=""DEVREF""><![CDATA[GBP]]></col></row></devncv></report>", l_strXml)
        ' By protocol: an EBICS file's protocol is kept whole
        Sql("INSERT INTO WMFILE (REFTFI, VPNAME, VCNAME, TYPEPTC, DEVREF, AMOUNT, NBR_TRANS, STATUS, STATUS_DATE) VALUES (7306, 'RPTE', 'RPTC1', 268435456, 'EUR', 40, 1, 3, {ts '2024-02-10 10:00:00'})")
        ' This report groups by 11 and filters on the protocol, so only file 7306 matches.
        Dim l_strId As String = Report().CreateRpt(Values("RPTTYPE=0&RPTNAME=Ebics&RPTPERIODCHK=P1&perioddatestart=2/1/2024&perioddateend=2/29/2024&listselected=2&RPTGRPBY1=11&RPTDATAFILTER1=268435456&RPTFMTTYPE=2")).ToString()
        Report().GenIntermediateFile(l_strFile, l_strId, l_strFormat, l_strType, l_strAlert1, l_strAlert2, l_strName)
        ' The row is keyed by the full protocol value, with an amount of 40.
        Assert.Contains("<lstrow><row><col i=""RPTGRPBY1""><![CDATA[268435456]]></col><col i=""SAMOUNT""><![CDATA[40", IO.File.ReadAllText(l_strFile))
    End Sub

    <Fact>
    Public Sub GenIntermediateFile_RefusesAnotherUsersReportAnUnknownPeriodOrType()
        Dim l_strOut As String = ""
        Dim l_iOther = CreateFiles("RPTX")
        ' A report owned by RPTX is unknown to RPTU. The message is cut at the first '<' to drop
        ' any markup after the text.
        Assert.Equal("[28009]Unknown Report Name.", Assert.Throws(Of ApplicationException)(Sub() Report().GenIntermediateFile("x.xml", l_iOther.ToString(), l_strOut, l_strOut, l_strOut, l_strOut, l_strOut)).Message.Split("<"c)(0))
        ' Inserts one row with period type 7 and one with report type 5, both values the generator
        ' refuses.
        Sql("INSERT INTO WMREPORT (RPTVUNAME, RPTVPNAME, RPTTYPE, RPTNAME, RPTPERIODCHK, RPTPERIODTYPE) VALUES ('RPTU', 'RPTE', 0, 'P', 1, 7), ('RPTU', 'RPTE', 5, 'T', 1, 0)")
        For Each l_strCase In {"P|Unknown Period.", "T|Unknown Report Type."}
            Dim l_strId As String = Sql("SELECT RPTID FROM WMREPORT WHERE RPTVPNAME = 'RPTE' AND RPTNAME = ?", l_strCase.Split("|"c)(0)).ToString()
            Assert.Equal("[28009]" & l_strCase.Split("|"c)(1), Assert.Throws(Of ApplicationException)(Sub() Report().GenIntermediateFile("x.xml", l_strId, l_strOut, l_strOut, l_strOut, l_strOut, l_strOut)).Message.Split("<"c)(0))
        Next
    End Sub

    <Fact>
    Public Sub CreateRpt_RefusesAnUnknownPeriodOrANonNumericCriterionAndKeepsNothing()
        ' A period value of P3 fails with error 28003.
        Assert.StartsWith("[28003]Unknown Period.", Assert.Throws(Of ApplicationException)(Function() Report().CreateRpt(Values("RPTTYPE=0&RPTNAME=Bad&RPTPERIODCHK=P3"))).Message)
        ' The criterion "1;2" is not a number, so error 28004 is raised inside 28003.
        Assert.StartsWith("[28003][28004]Invalid numeric value", Assert.Throws(Of ApplicationException)(Function() Report().CreateRpt(Values("RPTTYPE=0&RPTNAME=Bad&RPTPERIODCHK=P2&RPTPERIODTYPE=0&RPTSTATUS=1;2"))).Message)
        ' Neither failed create leaves a WMREPORT row behind.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM WMREPORT WHERE RPTVPNAME = 'RPTE'")))
    End Sub
End Class
