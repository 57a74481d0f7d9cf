''' <summary>The saved search filters (FILTERPAY, ELEMENTPAY) through WEBMONITOR.FILTER(), on the
''' rows of entity FLTENT: users FLTU1 and FLTU2.</summary>
Public Class WMFILTERTests

    ''' <summary>
    ''' Clears FLTENT's filters, their criteria and any task row using them, then adds two right
    ''' rows and four filters. Ids are returned in this order: 0 FLTU1's own default of type 2000, 1
    ''' FLTU1's type 2001, 2 FLTU2's shared one (UTILISATION 1), 3 FLTU2's private one.
    ''' </summary>
    Private Shared Function Seed() As Integer()
        ' Task rows go first: their subquery finds the ids through FILTERPAY, which is emptied
        ' below.
        Sql("DELETE FROM AP_TASK_DATA WHERE TINTEGER IN (SELECT IDFILTER FROM FILTERPAY WHERE VPNAME = 'FLTENT')")
        Sql("DELETE FROM ELEMENTPAY WHERE IDFILTER IN (SELECT IDFILTER FROM FILTERPAY WHERE VPNAME = 'FLTENT')")
        Sql("DELETE FROM FILTERPAY WHERE VPNAME = 'FLTENT'")
        Sql("DELETE FROM WMRIGHTENTITY WHERE WMVPNAME = 'FLTENT'")
        ' FLTPA and FLTPB are the values GetCritere later lists for field 2002.
        Sql("INSERT INTO WMRIGHTENTITY (WMREID, WMVPNAME, VPNAME, PROTOCOLE, VXNAME, VCNAME) VALUES (9801, 'FLTENT', 'FLTPA', 3, 'FLTSA', NULL), (9802, 'FLTENT', 'FLTPB', 5, 'FLTSB', NULL)")
        ' Bound 3 gives four elements, indices 0 to 3.
        Dim l_arrIds(3) As Integer
        Dim l_arrRows = {({"FLTU1", "FLT mine", 2000, 0, 1}), ({"FLTU1", "FLT other type", 2001, 0, 0}), ({"FLTU2", "FLT shared", 2000, 1, 0}), ({"FLTU2", "FLT private", 2000, 0, 0})}
        For l_i = 0 To 3
            ' Each row array gives the five ? values in order; VPNAME is fixed in the statement.
            Sql("INSERT INTO FILTERPAY (VUNAME, LIBELLE, TYPE, UTILISATION, VPNAME, DEFAULTFILTER) VALUES (?, ?, ?, ?, 'FLTENT', ?)", l_arrRows(l_i))
            ' The id is read back by label, so the labels must be unique among existing rows.
            l_arrIds(l_i) = CInt(Sql("SELECT IDFILTER FROM FILTERPAY WHERE LIBELLE = ?", l_arrRows(l_i)(1)))
        Next
        ' Filter 0 gets two criteria and filter 2 gets one; the other two have none.
        Sql("INSERT INTO ELEMENTPAY (IDFILTER, NATURE, SELECTION) VALUES (?, 2002, 'VPNAME in (''FLTPA'',''FLTPB'')'), (?, 2007, 'AMOUNT between 10 and 250.5'), (?, 2003, 'PROTOCOLE in (3)')", l_arrIds(0), l_arrIds(0), l_arrIds(2))
        Return l_arrIds
    End Function

    ''' <summary>
    ''' A FLTU1 facade on FLTENT, with read and write privileges set as asked before FILTER() is
    ''' called.
    ''' </summary>
    Private Shared Function Filter(Optional ByVal p_blnRead As Boolean = True, Optional ByVal p_blnWrite As Boolean = True) As Object
        Dim l_oPage = NewFacade("FLTENT", "FLTU1")
        l_oPage.ReadingPrivilege = p_blnRead
        l_oPage.WrittingPrivilege = p_blnWrite
        Return l_oPage.FILTER()
    End Function

    Private Shared Function IsDefault(ByVal p_iId As Integer) As Boolean
        Return CBool(Sql("SELECT DEFAULTFILTER FROM FILTERPAY WHERE IDFILTER = ?", p_iId))
    End Function

    ''' <summary>
    ''' Builds form values from "a=b&amp;c=d". Only the first = splits a pair, so a value may hold
    ''' =, but no value may hold &amp;.
    ''' </summary>
    Private Shared Function Form(ByVal p_strForm As String) As Object
        Dim l_oValues As New Global.WEBMONITOR.REQUESTDATA()
        For Each l_strPair In p_strForm.Split("&"c)
            l_oValues.Add(l_strPair.Split("="c)(0), l_strPair.Substring(l_strPair.IndexOf("="c) + 1))
        Next
        Return l_oValues
    End Function

    <Fact>
    Public Sub LstFilter_ListsOwnFiltersAndOthersSharedOnes()
        Dim l_arrIds = Seed()
        ' For types 2000 and 2001 FLTU1 sees its own two filters and FLTU2's shared one, three in
        ' all; the private one stays hidden.
        Dim l_strXml As String = Filter().LstFilter("1", "10", "2000,2001")
        Assert.StartsWith("<pagination><pagesize>10</pagesize><numelmt>3</numelmt>", l_strXml)
        ' An empty default element marks the filter whose DEFAULTFILTER is 1.
        Assert.Contains("<item><id>" & l_arrIds(0) & "</id><libelle><![CDATA[FLT mine]]></libelle><type>2000</type><default/></item>", l_strXml)
        Assert.Contains("<id>" & l_arrIds(1) & "</id>", l_strXml)
        ' An empty util element marks a shared filter.
        Assert.Contains("<id>" & l_arrIds(2) & "</id><libelle><![CDATA[FLT shared]]></libelle><type>2000</type><util/></item>", l_strXml)
        Assert.DoesNotContain("FLT private", l_strXml)
        ' Page 2 with 2 per page holds the third item, which is the shared filter.
        Assert.EndsWith("<item><id>" & l_arrIds(2) & "</id><libelle><![CDATA[FLT shared]]></libelle><type>2000</type><util/></item></list>", CStr(Filter().LstFilter("2", "2", "2000,2001")))
        ' Page 3 lies past the three items: the list is empty, yet currentpage still reads 3.
        Assert.EndsWith("<currentpage>3</currentpage></pagination><list></list>", CStr(Filter().LstFilter("3", "2", "2000,2001")))
    End Sub

    <Fact>
    Public Sub LstFilter_ReadingAloneListsSharedFilters_NoPrivilegeOrBadTypeIsRefused()
        Dim l_arrIds = Seed()
        ' Reading without writing lists only the filters shared by others, here one of type 2000.
        Dim l_strXml As String = Filter(True, False).LstFilter("1", "10", "2000")
        Assert.Contains("<numelmt>1</numelmt>", l_strXml)
        Assert.Contains("<id>" & l_arrIds(2) & "</id>", l_strXml)
        Assert.DoesNotContain("FLT mine", l_strXml)
        ' With no privilege at all the call throws.
        Assert.Throws(Of ApplicationException)(Function() Filter(False, False).LstFilter("1", "10", "2000"))
        ' A type list carrying SQL is refused as not being a number.
        Assert.Contains("Invalid number", Assert.Throws(Of ApplicationException)(Function() Filter().LstFilter("1", "10", "2000) OR (1=1")).Message)
    End Sub

    <Fact>
    Public Sub ViewFilter_ShowsTheSavedCriteriaAndTheCurrencyList()
        Dim l_arrIds = Seed()
        ' The expected start runs from CHECK2002 and CHECK2007 straight to TabCurrency, so this
        ' nature 2005 row does not appear in it.
        Sql("INSERT INTO ELEMENTPAY (IDFILTER, NATURE, SELECTION) VALUES (?, 2005, 'VCNAME in (''NOTMINE'')')", l_arrIds(0))
        Dim l_strXml As String = Filter().ViewFilter("MOD", l_arrIds(0).ToString(), "")
        ' rwprivilege shows because the facade has write privilege.
        Assert.StartsWith("<rwprivilege/><dfilter><val>0</val></dfilter><values><libelle><![CDATA[FLT mine]]></libelle><utilisation>0</utilisation><dfilter>1</dfilter><idfilter>" & l_arrIds(0) & "</idfilter><type>2000</type>" &
            "<field t=""PopUp"" i=""CHECK2002""><val><![CDATA[FLTPA]]></val><val><![CDATA[FLTPB]]></val></field><field i=""CHECK2007""><item i=""AMOUNT""><min>10</min><max>250.5</max></item></field><TabCurrency><![CDATA[<option value=", l_strXml)
        Assert.Contains("<option value=""EUR"">EUR</option>", l_strXml)
        Sql("INSERT INTO ELEMENTPAY (IDFILTER, NATURE, SELECTION) VALUES (?, 6410, 'DEVISE in (''EUR'',''USD'')')", l_arrIds(1))
        Sql("UPDATE FILTERPAY SET TYPE = 2004 WHERE IDFILTER = ?", l_arrIds(1))
        l_strXml = Filter().ViewFilter("MOD", l_arrIds(1).ToString(), "")
        ' A saved currency criterion shows as items, and the same codes come back selected in the
        ' option list.
        Assert.Contains("<field t=""Line"" i=""CHECK6410""><item i=""EUR""/><item i=""USD""/></field>", l_strXml)
        Assert.Contains("<option value=""EUR"" selected>EUR</option>", l_strXml)
        Assert.Contains("<option value=""USD"" selected>USD</option>", l_strXml)
        ' A period is saved up to the day after its end: 2024-03-01 shows the end 02/29/2024
        Sql("INSERT INTO ELEMENTPAY (IDFILTER, NATURE, SELECTION) VALUES (?, 5008, 'STATUS_DATE >= {d ''2024-02-01''} AND STATUS_DATE < {d ''2024-03-01''}')", l_arrIds(1))
        Sql("UPDATE FILTERPAY SET TYPE = 2003 WHERE IDFILTER = ?", l_arrIds(1))
        Assert.Contains("<field i=""CHECK5008""><item i=""DATE""><begin>02/01/2024</begin><end>02/29/2024</end></item></field>", CStr(Filter().ViewFilter("MOD", l_arrIds(1).ToString(), "")))
        ' ADD with read privilege only gives no rwprivilege, the label placeholder, and a currency
        ' list with nothing selected.
        l_strXml = Filter(True, False).ViewFilter("ADD", "", "2001")
        Assert.StartsWith("<dfilter><val>0</val></dfilter><values><type>2001</type><libelle><![CDATA[**LABEL_FILTER**]]></libelle><TabCurrency><![CDATA[", l_strXml)
        Assert.Contains("<option value=""USD"">USD</option>", l_strXml)
        ' An id with no filter fails with error 25006.
        Assert.Contains("[25006]", Assert.Throws(Of ApplicationException)(Function() Filter().ViewFilter("MOD", "999999", "")).Message)
    End Sub

    <Fact>
    Public Sub Create_SavesTheFilterAndItsCriteria_ADuplicateLabelIsNotSaved()
        Dim l_arrIds = Seed()
        ' Create returns 0 when it saves; who=0 makes the filter private, and of the keys sent
        ' only 2004 becomes a criterion.
        Assert.Equal(0, Filter().Create(Form("who=0&type=2000&libelle=FLT new &default=YES&2004=VXNAME in ('FLTSA')&word=x")))
        Dim l_iId = CInt(Sql("SELECT IDFILTER FROM FILTERPAY WHERE VPNAME = 'FLTENT' AND VUNAME = 'FLTU1' AND LIBELLE = 'FLT new' AND TYPE = 2000 AND UTILISATION = 0 AND DEFAULTFILTER = 1"))
        Assert.Equal("2004:VXNAME in ('FLTSA')", CStr(Sql("SELECT NATURE || ':' || SELECTION FROM ELEMENTPAY WHERE IDFILTER = ?", l_iId)))
        ' Saving a new default takes the flag off FLT mine.
        Assert.False(IsDefault(l_arrIds(0)))
        ' A label already used returns 1 and saves nothing: the count stays at the three seeded
        ' type 2000 filters plus the new one.
        Assert.Equal(1, Filter().Create(Form("who=1&type=2000&libelle=FLT shared&2002=VPNAME in ('FLTPA')")))
        Assert.Equal(4L, CLng(Sql("SELECT COUNT(*) FROM FILTERPAY WHERE VPNAME = 'FLTENT' AND TYPE = 2000")))
        Assert.Contains("Invalid number", Assert.Throws(Of ApplicationException)(Function() Filter().Create(Form("who=0&type=x&libelle=FLT bad"))).Message)
    End Sub

    <Fact>
    Public Sub GetCritere_ListsTheChoicesOfAField_UnknownTypeOrFieldIsRefused()
        Seed()
        ' Word fltp matches FLTPA and FLTPB; with 1 per page, page 2 holds FLTPA.
        Dim l_strXml As String = Filter(True, False).GetCritere(Form("FILTERTYPE=filtertype2000&FIELD=2002&word=fltp&order=1&PG_NB=1&PG_CUR=2"))
        Assert.Equal("<data><field>2002</field><filtertype>filtertype2000</filtertype><order>1</order><word><![CDATA[fltp]]></word></data>" &
            "<pagination><pagesize>1</pagesize><numelmt>2</numelmt><maxpages>2</maxpages><currentpage>2</currentpage></pagination>" &
            "<list><item><id><![CDATA[FLTPA]]></id><libelle><![CDATA[FLTPA]]></libelle></item></list>", l_strXml)
        Assert.StartsWith("<rwprivilege/>", CStr(Filter().GetCritere(Form("FILTERTYPE=filtertype2001&FIELD=3003"))))
        ' Only FLTU1 gets right 9801; both users are given names in UTILS.
        Sql("DELETE FROM WMRIGHTUSER WHERE WMREID = 9801") : Sql("DELETE FROM UTILS WHERE VUNAME IN ('FLTU1', 'FLTU2')")
        Sql("INSERT INTO WMRIGHTUSER (WMREID, VUNAME) VALUES (9801, 'FLTU1')") : Sql("INSERT INTO UTILS (VUNAME, VPNAME, NOM_UTIL, PRENOM_UTIL) VALUES ('FLTU1', 'FLTPA', 'Durand', 'Ann'), ('FLTU2', 'FLTPA', 'Martin', 'Leo')")
        ' The user list of each filter type, narrowed by the word
        For Each l_strField In {"2003&FIELD=5001", "2004&FIELD=6416", "2005&FIELD=7010", "2006&FIELD=8524"}
            l_strXml = CStr(Filter().GetCritere(Form("FILTERTYPE=filtertype" & l_strField & "&word=dur")))
            Assert.Contains("<id><![CDATA[FLTU1]]></id>", l_strXml)
            Assert.DoesNotContain("FLTU2", l_strXml)
        Next
        ' A FILTERTYPE without the filtertype prefix is an unknown type.
        Assert.Contains("Unknown type", Assert.Throws(Of ApplicationException)(Function() Filter().GetCritere(Form("FILTERTYPE=2000&FIELD=2002"))).Message)
        ' Field 3002 is not a field of type 2000.
        Assert.Contains("Unknown field", Assert.Throws(Of ApplicationException)(Function() Filter().GetCritere(Form("FILTERTYPE=filtertype2000&FIELD=3002"))).Message)
    End Sub

    <Fact>
    Public Sub Update_ReplacesTheCriteriaAndMovesTheDefault()
        Dim l_arrIds = Seed()
        ' Update replaces filter 1's criteria and makes it the default.
        Filter().Update(Form("type=2001&FILTERID=" & l_arrIds(1) & "&default=YES&3004=VXNAME in ('FLTSB')"))
        Assert.True(IsDefault(l_arrIds(1)))
        Assert.Equal("3004:VXNAME in ('FLTSB')", CStr(Sql("SELECT NATURE || ':' || SELECTION FROM ELEMENTPAY WHERE IDFILTER = ?", l_arrIds(1))))
        Filter().Update(Form("type=2000&FILTERID=" & l_arrIds(0) & "&default=NO&2003=PROTOCOLE in (5)"))
        Assert.False(IsDefault(l_arrIds(0)))
        ' The criteria are replaced, not added to: filter 0 had two and now has one.
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM ELEMENTPAY WHERE IDFILTER = ?", l_arrIds(0))))
        Filter().Update(Form("type=2000&FILTERID=" & l_arrIds(2) & "&default=YES"))
        Assert.True(IsDefault(l_arrIds(2)))
        ' An id with no filter fails with error 25018.
        Assert.Contains("[25018]", Assert.Throws(Of ApplicationException)(Sub() Filter().Update(Form("type=2000&FILTERID=999999&default=YES"))).Message)
    End Sub

    <Fact>
    Public Sub Delete_RemovesOwnFiltersNotOthersNorOnesATaskUses()
        Dim l_arrIds = Seed()
        ' A task row now uses filter 1.
        Sql("INSERT INTO AP_TASK_DATA (DATANAME, TINTEGER) VALUES ('expfilter', ?)", l_arrIds(1))
        ' FLTU1's own filter with no task returns 0 and is deleted.
        Assert.Equal(0, Filter().Delete(l_arrIds(0).ToString()))
        ' A filter a task uses returns 1 and is kept.
        Assert.Equal(1, Filter().Delete(l_arrIds(1).ToString()))
        ' Another user's filter also returns 0, yet the count below shows it is kept.
        Assert.Equal(0, Filter().Delete(l_arrIds(2).ToString()))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM FILTERPAY WHERE IDFILTER IN (?, ?, ?)", l_arrIds(0), l_arrIds(1), l_arrIds(2))))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM FILTERPAY WHERE IDFILTER = ?", l_arrIds(0))))
        ' Removes any criteria rows of filter 0, whether or not Delete removed them.
        Sql("DELETE FROM ELEMENTPAY WHERE IDFILTER = ?", l_arrIds(0))
        ' An id that is not a number is refused.
        Assert.Contains("Invalid number", Assert.Throws(Of ApplicationException)(Function() Filter().Delete("1 OR 1=1")).Message)
    End Sub

End Class
