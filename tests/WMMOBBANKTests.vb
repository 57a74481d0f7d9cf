Imports System.IO

''' <summary>WMMOBBANK: an account-switching file (tests/data/asisr.xml: one Assgnmt, two Mod, two
''' TxDtls) imported for the contract MOBVX/MOBVC/EBICS of entity MOBBANKT, then listed.</summary>
Public Class WMMOBBANKTests
    ' ImportFile takes Windows paths only: on Linux this is a file of that name in the current folder.
    Private Const FilePath As String = "C:\MOBBANKT\asisr.xml"
    ''' <summary>
    ''' The fixture text is kept whole so the import and the stored copy can be compared with it; it
    ''' is found three folders above the test binaries.
    ''' </summary>
    Private Shared ReadOnly s_strXml As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "../../../data/asisr.xml"))

    ''' <summary>
    ''' Resets the MOBMSG1 rows of the three tables and right 14014, writes the given XML (or the
    ''' fixture) to FilePath and imports it with p_strPtc. It returns the MOBBANK object so a test
    ''' can list what was imported, and because every call deletes first, later counts reflect this
    ''' import alone.
    ''' </summary>
    Private Function Imported(Optional ByVal p_strXml As String = Nothing, Optional ByVal p_strPtc As String = "EBICS") As Object
        For Each l_strTable In {"WMASISRFILE", "WMASISRMODIF", "WMASISRTRN"}
            Sql("DELETE FROM " & l_strTable & " WHERE IDMESS = 'MOBMSG1'")
        Next
        Sql("DELETE FROM WMRIGHTUSER WHERE WMREID = 14014")
        Sql("DELETE FROM WMRIGHTENTITY WHERE WMREID = 14014")
        Sql("INSERT INTO WMRIGHTUSER (WMREID, VUNAME) VALUES (14014, 'MOBBANKU')")
        Sql("INSERT INTO WMRIGHTENTITY (WMREID, VPNAME, VXNAME, VCNAME, PROTOCOLE, CONTRACTMODE) VALUES (14014, 'MOBBANKT', 'MOBVX', 'MOBVC', 268435456, 0)")
        File.WriteAllText(FilePath, If(p_strXml, s_strXml))
        Dim l_oMob = NewFacade("MOBBANKT", "MOBBANKU").MOBBANK()
        l_oMob.ImportFile(FilePath, "MOBVX", "MOBVC", p_strPtc)
        Return l_oMob
    End Function

    <Fact>
    Public Sub ImportFile_WritesTheFileItsModificationsAndTransactions()
        Imported()
        Assert.Equal("2|MOBCPT1|MOBBANKT", CStr(Sql("SELECT NBRMODIF || '|' || NUMCPTE || '|' || VPNAME FROM WMASISRFILE WHERE IDMESS = 'MOBMSG1'")))
        ' Sorted by IDMODIF: MOD1 has 2 transactions and BIC NEWBFRPP, while MOD2 has none and an
        ' empty BIC.
        Assert.Equal("MOD1:2:New One:NEWBFRPP,MOD2:0:New Two:", CStr(Sql("SELECT GROUP_CONCAT(IDMODIF || ':' || NBRTRN || ':' || MODNAME || ':' || MODBIC ORDER BY IDMODIF) FROM WMASISRMODIF WHERE IDMESS = 'MOBMSG1'")))
        ' TRNIDICS and TRNBIC are joined with no separator: E2E1 carries only an ICS id, and E2E2
        ' only a BIC plus an empty motif.
        Assert.Equal("E2E1:FR12ZZZ123456:Invoice 7,E2E2:EMPBFRPP:", CStr(Sql("SELECT GROUP_CONCAT(TRNREF || ':' || TRNIDICS || TRNBIC || ':' || TRNMOTIF ORDER BY TRNREF) FROM WMASISRTRN WHERE IDMESS = 'MOBMSG1'")))
        ' The original file is kept gzipped in Base64.
        Using l_oZip As New Compression.GZipStream(New MemoryStream(Convert.FromBase64String(Sql("SELECT ORIFILE FROM WMASISRFILE WHERE IDMESS = 'MOBMSG1'"))), Compression.CompressionMode.Decompress)
            Assert.Equal(s_strXml, New StreamReader(l_oZip).ReadToEnd())
        End Using
        ' The Document element on the XML declaration's line
        Imported(s_strXml.Replace("?>" & vbLf, "?>"))
        ' With the Document element on the declaration's line, the import still finds both
        ' modifications and both transactions.
        Assert.Equal(2L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMASISRMODIF WHERE IDMESS = 'MOBMSG1'")))
        Assert.Equal(2L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMASISRTRN WHERE IDMESS = 'MOBMSG1'")))
    End Sub

    <Fact>
    Public Sub LstFile_ListsTheFilesOfTheUsersContracts()
        ' 5006 holds NUMCPTE and 5007 holds NBRMODIF, as written by the import.
        Dim l_strXml As String = Imported().LstFile(" AND WMASISRFILE.IDMESS = 'MOBMSG1'", "1", "10")
        Assert.Contains("<numelmt>1</numelmt>", l_strXml)
        Assert.Contains("<col i=""5006""><![CDATA[MOBCPT1]]></col><col i=""5007""><![CDATA[2]]></col></row>", l_strXml)
        Assert.Contains("<vxname><![CDATA[MOBVX]]></vxname><protocole>268435456</protocole>", l_strXml)
        ' A user without rights on the contract sees none of it.
        Assert.DoesNotContain("MOBMSG1", NewFacade("MOBBANKT", "MOBNOBODY").MOBBANK().LstFile(" AND WMASISRFILE.IDMESS = 'MOBMSG1'", "1", "10"))
    End Sub

    <Fact>
    Public Sub LstMod_PagesTheModifications()
        ' Page 2 at one row per page holds MOD1, so MOD2 comes first in the listing order.
        Dim l_strXml As String = Imported().LstMod(" AND WMASISRFILE.IDMESS = 'MOBMSG1'", "2", "1")
        ' A page of one row is shown without the pagination block.
        Assert.DoesNotContain("<pagination>", l_strXml)
        Assert.DoesNotContain("MOD2", l_strXml)
        Assert.Contains("<row><col i=""5008""><![CDATA[MOD1]]>", l_strXml)
        Assert.Contains("<col i=""5017""><![CDATA[02/03/2024 00:00:00]]></col></row></lstmod>", l_strXml)
    End Sub

    <Fact>
    Public Sub LstTrn_ListsTheTransactionsOfAModification()
        ' The filter can name WMASISRTRN columns, here keeping the two transactions of MOD1.
        Dim l_strXml As String = Imported().LstTrn(" AND WMASISRFILE.IDMESS = 'MOBMSG1' AND WMASISRTRN.IDMODIF = 'MOD1'", "1", "10")
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Contains("<col i=""5020""><![CDATA[E2E1]]></col><col i=""5021""><![CDATA[Power Co]]>", l_strXml)
        Assert.Contains("<col i=""5020""><![CDATA[E2E2]]></col><col i=""5021""><![CDATA[Employer]]>", l_strXml)
    End Sub

    <Fact>
    Public Sub LstModBenef_PagesTheBeneficiaryModifications()
        Sql("DELETE FROM BENEF_ASISR WHERE IDMESS LIKE 'MOBB%'")
        Sql("INSERT INTO BENEF_ASISR (IDMESS, DATE_TIME_REC, IDMODIF, MODNAME, DATESIGN) VALUES ('MOBB1', TIMESTAMP'2024-03-01 10:00:00', 'BM1', 'New A', DATE'2024-02-01')")
        Sql("INSERT INTO BENEF_ASISR (IDMESS, DATE_TIME_REC, IDMODIF, MODNAME) VALUES ('MOBB2', TIMESTAMP'2024-03-02 11:00:00', 'BM2', 'New B')")
        ' Unlike the other filters, this one has no leading AND. MOBB1 lands on page 2, behind
        ' MOBB2's later DATE_TIME_REC, and this one-row page keeps its pagination block where
        ' LstMod's drops it.
        Dim l_strXml As String = NewFacade("MOBBANKT", "MOBBANKU").MOBBANK().LstModBenef("IDMESS LIKE 'MOBB%'", "2", "1")
        Assert.Contains("<numelmt>2</numelmt><maxpages>2</maxpages>", l_strXml)
        Assert.Contains("<row><col i=""5218""><![CDATA[MOBB1]]></col><col i=""5216""><![CDATA[03/01/2024 10:00:00]]></col><col i=""5208""><![CDATA[BM1]]>", l_strXml)
        Assert.Contains("<col i=""5217""><![CDATA[02/01/2024 00:00:00]]></col></row></lstmod>", l_strXml)
    End Sub

    <Fact>
    Public Sub Arguments_AreCheckedBeforeAnyWork()
        Dim l_oMob = NewFacade("MOBBANKT", "MOBBANKU").MOBBANK()
        ' A path that is not a Windows path, and a contract name of a different shape, are both
        ' refused with Invalid Parameter.
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Sub() l_oMob.ImportFile("/tmp/asisr.xml", "MOBVX", "MOBVC", "EBICS")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Sub() l_oMob.ImportFile(FilePath, "MOBVX123X", "MOBVC", "EBICS")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oMob.LstFile(" AND 1=1; DROP", "1", "10")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oMob.LstMod("", "x", "10")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oMob.LstTrn("", "1", "")).Message)
    End Sub

    <Fact>
    Public Sub ImportFile_WritesNothingWhenAPartFails()
        ' An unknown protocol leaves no value for PROTOCOLE; a Mod without Id fails after the file row.
        Assert.StartsWith("[29001][29003]", Assert.Throws(Of ApplicationException)(Sub() Imported(p_strPtc:="NOSUCH")).Message)
        ' Removing MOD2's Id makes the import fail with [29004] after the file row is written, yet
        ' neither WMASISRFILE nor WMASISRMODIF keeps a row: the writes are undone together.
        Assert.StartsWith("[29001][29004]", Assert.Throws(Of ApplicationException)(Sub() Imported(s_strXml.Replace("<a:Id>MOD2</a:Id>", ""))).Message)
        Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMASISRFILE WHERE IDMESS = 'MOBMSG1'")))
        Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMASISRMODIF WHERE IDMESS = 'MOBMSG1'")))
    End Sub

End Class
