''' <summary>WMSECURITY through the facade, on entity SECTEST: contracts 911001-911003 (911001, 911002 EBICS
''' transport), 911004 of entity SECTOTH; user SECTU1 holds 911002.</summary>
Public Class WMSECURITYTests

    ''' <summary>
    ''' The protocol value bound to contracts 911001, 911002 and 911004 in the setup.
    ''' </summary>
    Private Const EBICS As Long = 268435456

    Public Sub New()
        ' Clears both rights tables, the contracts, the entity's users, the partners and their
        ' certificates so that each test starts empty.
        Sql("DELETE FROM WMRIGHTUSER WHERE WMREID BETWEEN 911001 AND 911004; DELETE FROM AFRIGHTUSER WHERE WMREID BETWEEN 911001 AND 911004;
             DELETE FROM WMRIGHTENTITY WHERE WMREID BETWEEN 911001 AND 911004; DELETE FROM UTILS WHERE VPNAME = 'SECTEST';
             DELETE FROM ENTITE WHERE VPNAME IN ('SECTP1','SECTP2'); DELETE FROM WMEBICSCERT WHERE VPNAME IN ('SECTP1','SECTP9')")
        ' Contract 911003 uses protocol 1, so it is the only SECTEST contract without the EBICS
        ' value. Contract 911004 belongs to SECTOTH.
        Sql("INSERT INTO WMRIGHTENTITY (WMREID,WMVPNAME,VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES
             (911001,'SECTEST','SECTP1','SRV1','CTR1',?,0), (911002,'SECTEST','SECTP2','SRV2','CTR2',?,0),
             (911003,'SECTEST','SECTP1','SRV3','CTR3',1,0), (911004,'SECTOTH','SECTP9','SRV9','CTR9',?,0)", EBICS, EBICS, EBICS)
        Sql("INSERT INTO WMRIGHTUSER (VUNAME,WMREID) VALUES ('SECTU1',911002)")
    End Sub

    Private Shared Function Sec() As Object
        Return NewFacade("SECTEST", "SECTADM").SECURITY()
    End Function

    Private Shared Function Access(ByVal p_strXml As String) As String
        ' "id=acces" of each row, in list order
        Return String.Join(" ", Text.RegularExpressions.Regex.Matches(p_strXml, "WMREID""><!\[CDATA\[(\d+).*?ACCES""><!\[CDATA\[(\d)").Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value))
    End Function

    Private Shared Function Rights(ByVal p_strTable As String) As String
        ' The table name is joined into the query text; only WMRIGHTUSER and AFRIGHTUSER are
        ' passed. Ids come back sorted and space-separated.
        Return CStr(Sql("SELECT GROUP_CONCAT(WMREID ORDER BY WMREID SEPARATOR ' ') FROM " & p_strTable & " WHERE VUNAME = 'SECTU1'"))
    End Function

    <Fact>
    Public Sub LstContractAccess_PagesTheEntityContractsWithTheUserAccess()
        ' Page 1 with size 2, out of the three SECTEST contracts.
        Dim l_strXml As String = Sec().LstContractAccess("SECTU1", "1", "2")
        ' The count covers the entity's three contracts; 911004 of SECTOTH is not included.
        Assert.Contains("<numelmt>3</numelmt>", l_strXml)
        Assert.Equal("911001=0 911003=0", Access(l_strXml))
        ' 911002 is on page 2 and has access 1, because SECTU1 holds it in WMRIGHTUSER.
        Assert.Equal("911002=1", Access(Sec().LstContractAccess("SECTU1", "2", "2")))
        ' An entity with no contract: the empty list
        Assert.Contains("<lstcontract></lstcontract>", NewFacade("SECTNONE", "SECTADM").SECURITY().LstContractAccess("SECTU1", "1", "2"))
        ' A non-numeric page number throws.
        Assert.Throws(Of ApplicationException)(Function() Sec().LstContractAccess("SECTU1", "x", "2"))
    End Sub

    <Fact>
    Public Sub LstContractAccess_ChoicesCarriedAcrossPagesOverrideTheTable()
        ' The fourth argument marks 911001 as chosen. The fifth argument clears 911002, even
        ' though the table grants it.
        Assert.Equal("911001=1 911003=0 911002=0", Access(Sec().LstContractAccess("SECTU1", "", "10", "µREF_911001=911001", "µREF_911002=911002")))
        ' "ALL" sets every contract to 1 except 911003, which is listed in the fifth argument.
        Assert.Equal("911001=1 911003=0 911002=1", Access(Sec().LstContractAccess("SECTU1", "", "10", "", "µREF_911003=911003", "ALL")))
    End Sub

    <Fact>
    Public Sub SetContractAccess_GrantsAndTakesBackOnlyTheEntityContracts()
        ' Grants 911001 and takes back 911002. 911004 belongs to SECTOTH and is not granted.
        Sec().SetContractAccess("SECTU1", Form("NB_REF=µREF_911001=911001µREF_911004=911004&NB_REF_RMV=µREF_911002=911002"))
        Assert.Equal("911001", Rights("WMRIGHTUSER"))
        ' "ALL" minus 911003 grants 911001 and 911002 only.
        Sec().SetContractAccess("SECTU1", Form("NB_REF_ALL=ALL&NB_REF_RMV=µREF_911003=911003"))
        Assert.Equal("911001 911002", Rights("WMRIGHTUSER"))
        ' A malformed id is refused and the transaction rolled back
        Dim l_oEx = Assert.Throws(Of ApplicationException)(Sub() Sec().SetContractAccess("SECTU1", Form("NB_REF_RMV=µREF_911001=911001µREF_x=x1")))
        Assert.StartsWith("[27001]Invalid numeric value", l_oEx.Message)
        Assert.Equal("911001 911002", Rights("WMRIGHTUSER"))
    End Sub

    <Fact>
    Public Sub LstContractAccessAfrd_ReadsAFRIGHTUSER()
        Sql("INSERT INTO AFRIGHTUSER (VUNAME,WMREID) VALUES ('SECTU1',911003)")
        ' Access is read from AFRIGHTUSER, so 911002, held only in WMRIGHTUSER, shows 0.
        Assert.Equal("911001=0 911003=1 911002=0", Access(Sec().LstContractAccessAfrd("SECTU1", "1", "10")))
    End Sub

    <Fact>
    Public Sub SetContractAccessAfrd_WritesAFRIGHTUSER()
        Sec().SetContractAccessAfrd("SECTU1", Form("NB_REF=µREF_911001=911001µREF_911003=911003"))
        Assert.Equal("911001 911003", Rights("AFRIGHTUSER"))
        ' WMRIGHTUSER keeps its single setup row.
        Assert.Equal("911002", Rights("WMRIGHTUSER"))
    End Sub

    <Fact>
    Public Sub LstContractEbicsT_ListsAndSortsTheEbicsTransportContracts()
        ' Only EBICS contracts of SECTEST are listed: 911003 has protocol 1 and 911004 belongs to
        ' another entity.
        Dim l_strXml As String = Sec().LstContractEbicsT("1", "10", "", "", "")
        Assert.Contains("<numelmt>2</numelmt>", l_strXml)
        Assert.Matches("911001.*911002", l_strXml)
        Assert.DoesNotContain("911003", l_strXml)
        Assert.DoesNotContain("911004", l_strXml)
        ' The third argument is appended to the query as a filter. The list is sorted by field
        ' 9002 descending with one row per page, so CTR2 comes first.
        l_strXml = Sec().LstContractEbicsT("1", "1", " AND WMRIGHTENTITY.VCNAME LIKE 'CTR%'", "9002", "desc")
        Assert.Contains("<lstfield filedid=""9002"" orderby=""desc"">", l_strXml)
        Assert.Contains("<col i=""9002""><![CDATA[CTR2]]></col>", l_strXml)
        Assert.Contains("<lstcontract></lstcontract>", NewFacade("SECTNONE", "SECTADM").SECURITY().LstContractEbicsT("1", "10", "", "", ""))
        ' Field 9003 is refused with error 27002.
        Assert.StartsWith("[27002]Unknown field", Assert.Throws(Of ApplicationException)(Function() Sec().LstContractEbicsT("1", "10", "", "9003", "")).Message)
    End Sub

    <Fact>
    Public Sub LstSelectMenu_ListsTheEntityUsersOrPartners()
        Sql("INSERT INTO UTILS (VUNAME,VPNAME,NOM_UTIL,PRENOM_UTIL) VALUES ('SECTU1','SECTEST','Martin','Anne'), ('SECTU2','SECTEST','Durand','Paul')")
        Sql("INSERT INTO ENTITE (VPNAME,NOM,TYPE_PARTENAIRE) VALUES ('SECTP1','Partner one',0), ('SECTP2','Partner two',1)")
        ' The fourth argument is echoed back as openerformname.
        Dim l_strXml As String = Sec().LstSelectMenu("1", "10", "UTILS", "frmAccess")
        Assert.Contains("<openerformname>frmAccess</openerformname>", l_strXml)
        ' A user's label is the last name and first name joined by " - ".
        Assert.Contains("<item><id><![CDATA[SECTU2]]></id><libelle><![CDATA[Durand - Paul]]></libelle></item>", l_strXml)
        ' Page 2 with size 1 holds only SECTP2.
        Assert.Contains("<list><item><id><![CDATA[SECTP2]]></id><libelle><![CDATA[Partner two]]></libelle></item></list>", Sec().LstSelectMenu("2", "1", "ENTITE", "frmEbics"))
        Assert.Contains("<list></list>", NewFacade("SECTNONE", "SECTADM").SECURITY().LstSelectMenu("1", "10", "UTILS", "frm"))
        ' A list type other than UTILS or ENTITE fails with error 27004.
        Assert.StartsWith("[27004]Unknown type", Assert.Throws(Of ApplicationException)(Function() Sec().LstSelectMenu("1", "10", "OTHER", "frm")).Message)
    End Sub

    <Fact>
    Public Sub GenNewCert_StoresAKeyPairAndItsSelfSignedCertificate()
        Sec().GenNewCert("SECTP1", "ALIAS1")
        ' The certificate is stored as Base64 DER.
        Dim l_oCert = Security.Cryptography.X509Certificates.X509CertificateLoader.LoadCertificate(Convert.FromBase64String(CStr(Sql("SELECT CERT FROM WMEBICSCERT WHERE VPNAME = 'SECTP1' AND ALIAS = 'ALIAS1'"))))
        Assert.Equal("CN=ALIAS1, O=SECTP1", l_oCert.Subject)
        Assert.Equal(Date.Today, CDate(Sql("SELECT DATECERT FROM WMEBICSCERT WHERE ALIAS = 'ALIAS1'")).Date)
        Using l_oKey = Security.Cryptography.RSA.Create()
            ' After generation the key row has STATUS 0 and holds a Base64 PKCS#8 private key. Its
            ' public half must equal the certificate's public key.
            l_oKey.ImportPkcs8PrivateKey(Convert.FromBase64String(CStr(Sql("SELECT PRIVKEY FROM WMEBICSCERT WHERE ALIAS = 'ALIAS1' AND STATUS = 0"))), Nothing)
            Assert.Equal(l_oCert.PublicKey.GetRSAPublicKey().ExportRSAPublicKey(), l_oKey.ExportRSAPublicKey())
        End Using
        ' Only a partner with an EBICS contract of the entity
        Assert.StartsWith("[27007]Unknown contract", Assert.Throws(Of ApplicationException)(Sub() Sec().GenNewCert("SECTP9", "ALIAS1")).Message)
    End Sub

    <Fact>
    Public Sub InitCert_MarksTheCertificateInitialised()
        ' Without a stored certificate, InitCert fails with error 27005.
        Assert.StartsWith("[27005]No certificate", Assert.Throws(Of ApplicationException)(Sub() Sec().InitCert("SECTP1", "ALIAS1")).Message)
        Sec().GenNewCert("SECTP1", "ALIAS1")
        Sec().InitCert("SECTP1", "ALIAS1")
        ' InitCert changes STATUS from 0 to 1.
        Assert.Equal(1L, CLng(Sql("SELECT STATUS FROM WMEBICSCERT WHERE VPNAME = 'SECTP1' AND ALIAS = 'ALIAS1'")))
    End Sub

    <Fact>
    Public Sub ResetCert_ClearsTheCertificate()
        Sec().GenNewCert("SECTP1", "ALIAS1")
        Sec().ResetCert("SECTP1", "ALIAS1")
        ' ResetCert deletes the row rather than blanking it.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM WMEBICSCERT WHERE VPNAME = 'SECTP1'")))
    End Sub

    <Fact>
    Public Sub GenEbicsInitLetter_WritesTheCertificateHash()
        Dim l_strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "WMSECURITYTests.letter.txt")
        Sec().GenNewCert("SECTP1", "ALIAS1")
        Sec().GenEbicsInitLetter("SECTP1", "ALIAS1", l_strFile)
        ' The SHA-256 digest of the stored DER certificate.
        Dim l_arrHash = Security.Cryptography.SHA256.HashData(Convert.FromBase64String(CStr(Sql("SELECT CERT FROM WMEBICSCERT WHERE VPNAME = 'SECTP1'"))))
        Dim l_strText As String = IO.File.ReadAllText(l_strFile)
        Assert.Contains("SECTP1", l_strText)
        Assert.Contains("ALIAS1", l_strText)
        ' The letter shows the digest as two 16-byte halves in uppercase hex, with a space between
        ' bytes.
        Assert.Contains(BitConverter.ToString(l_arrHash, 0, 16).Replace("-", " "), l_strText)
        Assert.Contains(BitConverter.ToString(l_arrHash, 16, 16).Replace("-", " "), l_strText)
        ' A partner name containing ';' is refused.
        Assert.Throws(Of ApplicationException)(Sub() Sec().GenEbicsInitLetter("SEC;P1", "ALIAS1", l_strFile))
    End Sub

    Private Shared Function Form(ByVal p_strValues As String) As Object
        Dim l_oValues As New Global.WEBMONITOR.REQUESTDATA()
        For Each l_strPair In p_strValues.Split("&"c)
            ' The key ends at the first '=' and the value keeps any later '=', as in
            ' "µREF_911001=911001".
            l_oValues.Add(l_strPair.Substring(0, l_strPair.IndexOf("="c)), l_strPair.Substring(l_strPair.IndexOf("="c) + 1))
        Next
        Return l_oValues
    End Function

End Class
