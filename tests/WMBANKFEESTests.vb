Imports System.IO

''' <summary>WMBANKFEES: a camt.086 file (tests/data/camt086.xml: report FEERPT1, statements STMT1
''' (MTDB, services SV1 and SV2) and STMT2 (MTDD, service SV1)) imported for the contract
''' FEEVX/FEEVC/EBICS of entity FEEENT, then listed.</summary>
Public Class WMBANKFEESTests
    ' ImportFile takes Windows paths only: on Linux this is a file of that name in the current folder.
    Private Const FilePath As String = "C:\FEES\camt086.xml"
    ''' <summary>
    ''' The expected document, read once for every test from tests/data three folders above the
    ''' build output; Imported writes it to FilePath, and the first test compares it with the copy
    ''' the import stores.
    ''' </summary>
    Private Shared ReadOnly s_strXml As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "../../../data/camt086.xml"))
    ''' <summary>
    ''' These fragments go after a column name and nest: files of FEEENT, then statements of those
    ''' files, then services of those statements, so together they reach every row an import for
    ''' FEEENT can write.
    ''' </summary>
    Private Const OfEntity As String = " IN (SELECT IDFILE FROM WMCAMT086FILE WHERE VPNAME = 'FEEENT')"
    Private Const StmtOfEntity As String = " IN (SELECT IDSTMT FROM WMCAMT086FEESSTMT WHERE IDFILE" & OfEntity & ")"
    Private Const SrvcOfEntity As String = " IN (SELECT IDSRVC FROM WMCAMT086LSTSRVCFACT WHERE IDSTMT" & StmtOfEntity & ")"

    ''' <summary>
    ''' Clears what an earlier import for FEEENT left, gives FEEUSR the right to contract
    ''' FEEVX/FEEVC, writes the XML (the shared document unless one is passed) and imports it
    ''' through a FEEENT/FEEUSR facade. It returns the BANKFEES object, so a test can call the
    ''' listing methods on the data it just wrote.
    ''' </summary>
    Private Function Imported(Optional ByVal p_strXml As String = Nothing, Optional ByVal p_strPath As String = FilePath) As Object
        ' Detail rows go first: their subqueries pass through CALMETHODB/CALMETHODD and the
        ' service list, which would match nothing once those rows were deleted.
        Sql("DELETE FROM WMCAMT086CALMETHODBDETAILS WHERE IDMETHODB IN (SELECT IDMETHODB FROM WMCAMT086CALMETHODB WHERE IDSRVC" & SrvcOfEntity & ")")
        Sql("DELETE FROM WMCAMT086CALMETHODDDETAILS WHERE IDMETHODD IN (SELECT IDMETHODD FROM WMCAMT086CALMETHODD WHERE IDSRVC" & SrvcOfEntity & ")")
        Sql("DELETE FROM WMCAMT086CALMETHODB WHERE IDSRVC" & SrvcOfEntity)
        Sql("DELETE FROM WMCAMT086CALMETHODD WHERE IDSRVC" & SrvcOfEntity)
        ' These three tables hang off statements, so they are emptied before WMCAMT086FEESSTMT,
        ' the table StmtOfEntity selects from.
        For Each l_strTable In {"WMCAMT086LSTSRVCFACT", "WMCAMT086DETAILSRATE", "WMCAMT086RECAPAMOUNT"}
            Sql("DELETE FROM " & l_strTable & " WHERE IDSTMT" & StmtOfEntity)
        Next
        Sql("DELETE FROM WMCAMT086FEESSTMT WHERE IDFILE" & OfEntity)
        Sql("DELETE FROM WMCAMT086FILE WHERE VPNAME = 'FEEENT'")
        ' Right 15015 is deleted and then inserted again, so rows left by a test that failed
        ' cannot pile up, and FEEUSR holds exactly this one contract.
        For Each l_strTable In {"WMRIGHTUSER", "WMRIGHTENTITY"}
            Sql("DELETE FROM " & l_strTable & " WHERE WMREID = 15015")
        Next
        Sql("INSERT INTO WMRIGHTUSER (WMREID, VUNAME) VALUES (15015, 'FEEUSR')")
        Sql("INSERT INTO WMRIGHTENTITY (WMREID, VPNAME, VXNAME, VCNAME, PROTOCOLE, CONTRACTMODE) VALUES (15015, 'FEEENT', 'FEEVX', 'FEEVC', 268435456, 0)")
        ' On Linux the Windows-style path is a plain file name in the current folder.
        File.WriteAllText(p_strPath, If(p_strXml, s_strXml))
        Dim l_oFees = NewFacade("FEEENT", "FEEUSR").BANKFEES()
        ' The vendor, contract and protocol passed match the right row just inserted, so the
        ' import is done for that contract.
        l_oFees.ImportFile(p_strPath, "FEEVX", "FEEVC", "EBICS")
        Return l_oFees
    End Function

    <Fact>
    Public Sub ImportFile_WritesTheStatementsServicesAndRates()
        Imported()
        ' STMT1 has cash account FR7600001 and no debit account; STMT2 has ACC2 and debit account
        ' FR7600002. Ordering inside GROUP_CONCAT keeps the expected string fixed.
        Assert.Equal("STMT1:MTDB:FR7600001:,STMT2:MTDD:ACC2:FR7600002", CStr(Sql("SELECT GROUP_CONCAT(STATEMENTID || ':' || TAXCALCMTD || ':' || CASHACCTID || ':' || DEBITACCTID ORDER BY STATEMENTID) FROM WMCAMT086FEESSTMT WHERE IDFILE" & OfEntity)))
        ' A Sgn of false makes the amount negative.
        Assert.Equal("CTND:4.50000USD,SCBT:-15.00000EUR,TXTS:3.00000EUR", CStr(Sql("SELECT GROUP_CONCAT(COMPTPCD || ':' || COMPVALAMT || COMPVALCCY ORDER BY COMPTPCD) FROM WMCAMT086RECAPAMOUNT WHERE IDSTMT" & StmtOfEntity)))
        ' SV1 appears twice because both statements list it, and ordering by service id puts both
        ' rows before SV2.
        Assert.Equal("SV1:UPRC:PVCH,SV1:UPRC:PVCH,SV2:FCHG:WVED", CStr(Sql("SELECT GROUP_CONCAT(BKSVRCID || ':' || SVRCPRICMTD || ':' || PMTMTD ORDER BY BKSVRCID) FROM WMCAMT086LSTSRVCFACT WHERE IDSTMT" & StmtOfEntity)))
        ' The whole import writes a single exchange rate row, USD to EUR at 0.9.
        Assert.Equal("USD>EUR 0.90000", CStr(Sql("SELECT SRCCCY || '>' || TGTCCT || ' ' || XCHGRATE FROM WMCAMT086DETAILSRATE WHERE IDSTMT" & StmtOfEntity)))
        Assert.Equal("SV1:2.00000,SV2:1.00000", CStr(Sql("SELECT GROUP_CONCAT(BKSVRCID || ':' || TAXPRICAMT ORDER BY BKSVRCID) FROM WMCAMT086CALMETHODBDETAILS WHERE IDMETHODB IN (SELECT IDMETHODB FROM WMCAMT086CALMETHODB WHERE IDSRVC" & SrvcOfEntity & ")")))
        ' Only STMT2 uses method MTDD, so only its SV1 has a method D row.
        Assert.Equal("SV1:0.50000USD", CStr(Sql("SELECT BKSVRCID || ':' || SVRCTAXPRICAMT || SVRCTAXPRICCCY FROM WMCAMT086CALMETHODD WHERE IDSRVC" & SrvcOfEntity)))
        ' The file is kept gzipped in Base64; the gzip made beside it is gone.
        Using l_oZip As New Compression.GZipStream(New MemoryStream(Convert.FromBase64String(Sql("SELECT ORIFILE FROM WMCAMT086FILE WHERE VPNAME = 'FEEENT'"))), Compression.CompressionMode.Decompress)
            ' Base64-decoded and gunzipped, the stored file must equal the text written, character
            ' for character.
            Assert.Equal(s_strXml, New StreamReader(l_oZip).ReadToEnd())
        End Using
        ' The import writes a gzip beside the input while it works, and it must be deleted
        ' afterwards.
        Assert.False(File.Exists(FilePath & ".gz"))
    End Sub

    <Fact>
    Public Sub ImportFile_ReadsADocumentInTheDefaultNamespaceOrOnTheDeclarationsLine()
        ' Two variants of the document: one moves the c prefix to the default namespace, the other
        ' puts the root on the same line as the XML declaration. Each is imported afresh, because
        ' Imported clears first.
        For Each l_strXml In {s_strXml.Replace("xmlns:c=", "xmlns=").Replace("<c:", "<").Replace("</c:", "</"), s_strXml.Replace("?>" & vbLf, "?>")}
            Imported(l_strXml)
            ' Both variants must give the same counts as the original: 2 statements and 3 service
            ' rows.
            Assert.Equal(2L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMCAMT086FEESSTMT WHERE IDFILE" & OfEntity)))
            Assert.Equal(3L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMCAMT086LSTSRVCFACT WHERE IDSTMT" & StmtOfEntity)))
        Next
    End Sub

    <Fact>
    Public Sub LstStmt_ListsTheStatementsOfTheUsersContracts()
        ' The filter fragment is appended to the listing query; this asks for page 1 with 10 rows
        ' per page.
        Dim l_strXml As String = Imported().LstStmt(" AND WMCAMT086FILE.VPNAME = 'FEEENT'", "1", "10")
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Contains("<col i=""6000""><![CDATA[FEERPT1 / STMT1]]></col><col i=""6001""><![CDATA[02/01/2024 00:00:00]]></col>", l_strXml)
        Assert.Contains("<col i=""6008""><![CDATA[-15.00000 EUR]]></col><col i=""6009""><![CDATA[3.00000 EUR]]></col><col i=""6010""><![CDATA[ ]]></col><col i=""6011""><![CDATA[SETT]]></col><lstrate i=""MTDB""><row><col i=""SRCCCY""><![CDATA[USD]]>", l_strXml)
        Assert.Contains("<col i=""6006""><![CDATA[FR7600002]]></col><col i=""6007""><![CDATA[USD]]>", l_strXml)
        Assert.Contains("<col i=""6011""><![CDATA[CTND]]></col><lstrate i=""MTDD"">", l_strXml)
        ' A user with no right row sees none of the statements, even with the same filter.
        Assert.Contains("<numelmt>0</numelmt>", NewFacade("FEEENT", "FEENOBODY").BANKFEES().LstStmt(" AND WMCAMT086FILE.VPNAME = 'FEEENT'", "1", "10"))
    End Sub

    <Fact>
    Public Sub LstSrvcFact_PagesTheServicesWithTheirTaxes()
        Dim l_strXml As String = Imported().LstSrvcFact(" AND WMCAMT086FILE.VPNAME = 'FEEENT'", "1", "2")
        ' With 2 rows per page, the 3 services need 2 pages.
        Assert.Contains("<numelmt>3</numelmt><maxpages>2</maxpages>", l_strXml)
        ' Newest first: STMT2's SV1 (tax method D), then SV2 (method B); STMT1's SV1 is on page 2.
        Assert.Contains("<row><col i=""6020""><![CDATA[SV1]]></col><col i=""6021""><![CDATA[Transfer]]></col><col i=""6022""><![CDATA[BF0101 / BFT]]></col><col i=""6023""><![CDATA[3.00000]]></col><col i=""6024""><![CDATA[1.50000 USD]]>", l_strXml)
        Assert.Contains("<lst i=""MTDD""><row><col i=""SVRCTAXPRICAMT""><![CDATA[0.50000]]>", l_strXml)
        Assert.Contains("<col i=""6020""><![CDATA[SV2]]>", l_strXml)
        Assert.Contains("<lst i=""MTDB""><row><col i=""SVRCCHGHSTAMT""><![CDATA[5.00000]]>", l_strXml)
        ' The taxes appear only in the MTDB and MTDD lists, never under a TAXE name.
        Assert.DoesNotContain("TAXE", l_strXml)
    End Sub

    ''' <summary>
    ''' Sets EUR as FEEENT's reference currency and 1.25 as the USD rate, replacing any earlier
    ''' rows; the totals in the reference currency use these.
    ''' </summary>
    Private Sub RatesInPlace()
        Sql("DELETE FROM DEVISE_REF_WEB WHERE VPNAME = 'FEEENT'")
        Sql("DELETE FROM COURS_DEVISE_WEB WHERE VPNAME = 'FEEENT'")
        Sql("INSERT INTO DEVISE_REF_WEB (VPNAME, DEVISE) VALUES ('FEEENT', 'EUR')")
        Sql("INSERT INTO COURS_DEVISE_WEB (VPNAME, DEVISE, COURS) VALUES ('FEEENT', 'USD', 1.25)")
    End Sub

    <Fact>
    Public Sub TypeFees_TotalsTheFeesByCommonCodeAndCurrency()
        RatesInPlace()
        ' The counts read the services of the user's statements alone: not one of a statement of no file of theirs.
        Sql("DELETE FROM WMCAMT086LSTSRVCFACT WHERE IDSTMT = -1; INSERT INTO WMCAMT086LSTSRVCFACT (IDSTMT, CMONSVRCID, CMONSVRCIDISSR, SVRCPRICMTD, PMTMTD) VALUES (-1, 'BF0101', 'BFT', 'UPRC', 'PVCH')")
        ' An empty filter fragment totals every statement the user can see.
        Dim l_strXml As String = Imported().TypeFees("")
        Assert.Contains("<col i=""CMONSVRCID""><![CDATA[BF0101]]></col><col i=""CMONSVRCIDISSR""><![CDATA[BFT]]></col><col i=""TOT_SVRCVOL""><![CDATA[10.00000]]>", l_strXml)
        ' BF0101 is priced by unit and paid by voucher twice, on two accounts.
        Assert.Contains("<col i=""FCHG"">0</col><col i=""UPRC"">2</col><col i=""PVCH"">2</col><col i=""WVED"">0</col><col i=""COMPTE"">2</col>", l_strXml)
        ' The other common code has a single flat charge, waived, on one account.
        Assert.Contains("<col i=""FCHG"">1</col><col i=""UPRC"">0</col><col i=""PVCH"">0</col><col i=""WVED"">1</col><col i=""COMPTE"">1</col>", l_strXml)
        ' In the reference currency: 10 + 5 EUR and 4.5 USD at 1.25.
        Assert.Contains("<devref>EUR</devref>", l_strXml)
        ' Only the leading digits are checked, so the number of decimals in the total does not
        ' matter.
        Assert.Contains("<reftot><row><col i=""TOTREF_ORGCHGPRICAMT""><![CDATA[18.6", l_strXml)
    End Sub

    <Fact>
    Public Sub TypeFeesCpte_TotalsTheFeesByAccount()
        RatesInPlace()
        ' The fragment limits the totals to statements sent by FEEBFRPP.
        Dim l_strXml As String = Imported().TypeFeesCpte(" AND WMCAMT086FEESSTMT.SENDERID = 'FEEBFRPP'")
        Assert.Contains("<listtab><row><col i=""SENDERID""><![CDATA[FEEBFRPP]]></col><col i=""BKSVRCID""><![CDATA[SV1]]></col></row>", l_strXml)
        Assert.Contains("<col i=""CASHACCTID""><![CDATA[ACC2]]></col><col i=""SENDERID""><![CDATA[FEEBFRPP]]></col><col i=""TOT_SVRCVOL""><![CDATA[3.00000]]>", l_strXml)
        Assert.Contains("<col i=""CASHACCTID""><![CDATA[FR7600001]]></col><col i=""SENDERID""><![CDATA[FEEBFRPP]]></col><col i=""TOT_SVRCVOL""><![CDATA[10.00000]]>", l_strXml)
        ' Only a prefix is checked, as in the TypeFees test, so the decimals written do not
        ' matter.
        Assert.Contains("<reftot><row><col i=""TOTREF_ORGCHGPRICAMT""><![CDATA[13.6", l_strXml)
    End Sub

    <Fact>
    Public Sub Arguments_AreCheckedBeforeAnyWork()
        ' The facade is built without Imported, because each call must fail on its arguments
        ' before it reads or writes any row.
        Dim l_oFees = NewFacade("FEEENT", "FEEUSR").BANKFEES()
        ' A Unix-style path is refused, since ImportFile takes Windows paths only.
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Sub() l_oFees.ImportFile("/tmp/camt086.xml", "FEEVX", "FEEVC", "EBICS")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Sub() l_oFees.ImportFile(FilePath, "FEEVX", "FEEVC", "")).Message)
        ' A fragment holding a semicolon is refused.
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oFees.LstStmt(" AND 1=1; DROP", "1", "10")).Message)
        ' A page number that is not a number is refused.
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oFees.LstSrvcFact("", "x", "10")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oFees.TypeFees("a;b")).Message)
        Assert.Equal("Invalid Parameter", Assert.Throws(Of ApplicationException)(Function() l_oFees.TypeFeesCpte("a;b")).Message)
    End Sub

    <Fact>
    Public Sub ImportFile_WritesNothingWhenAPartFails()
        ' A volume that is no number fails after the file row; a gzipped file is no XML to the reader.
        Assert.StartsWith("[30001][30004]", Assert.Throws(Of ApplicationException)(Sub() Imported(s_strXml.Replace("<c:Vol>3</c:Vol>", "<c:Vol>three</c:Vol>"))).Message)
        ' The failure comes after the file row was written, yet no file row is left: the import
        ' keeps all or nothing.
        Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMCAMT086FILE WHERE VPNAME = 'FEEENT'")))
        ' A real gzip under a Windows-style name; the reader gets compressed bytes, not XML.
        Using l_oZip As New Compression.GZipStream(File.Create("C:\FEES\zipped.xml.gz"), Compression.CompressionMode.Compress)
            l_oZip.Write(Text.Encoding.UTF8.GetBytes(s_strXml))
        End Using
        Dim l_oFees = NewFacade("FEEENT", "FEEUSR").BANKFEES()
        Assert.StartsWith("[30001]", Assert.Throws(Of ApplicationException)(Sub() l_oFees.ImportFile("C:\FEES\zipped.xml.gz", "FEEVX", "FEEVC", "EBICS")).Message)
        ' The failed gzip import also leaves no statement rows.
        Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM WMCAMT086FEESSTMT WHERE IDFILE" & OfEntity)))
    End Sub

End Class
