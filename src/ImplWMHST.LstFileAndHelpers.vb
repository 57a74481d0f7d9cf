Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class ImplWMHST
    Inherits BASE

    ''' <summary>
    ''' Builds the XML for one page of WMFILE rows that the current user may see, for one contract
    ''' mode and direction. The output is a lstfield header, then the pagination block, then a
    ''' lstfile element when the page has rows. The count query and the page query share the same
    ''' where text, so p_iFilterId must be applied before either is built.
    ''' </summary>
    Public Function ImplLstFile(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, _
                                ByVal p_strPageSize As String, ByVal p_strContratSens As String, _
                                ByVal p_strContratMode As String, ByVal p_strFieldId As String, _
                                ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, _
                                ByVal p_iModelId As Integer) As String
        'Definition des variables
        Dim l_strXml As New StringBuilder("", 4096)
        ' Maps each selected WMFILE column name (key) to its field id (value). The row loop uses
        ' the column name from the recordset to look up the id, which becomes the i attribute of
        ' each col.
        Dim l_objField As New Hashtable(12)
        Dim l_strSqlCount As New StringBuilder("", 1024)
        Dim l_strSqlfield As New StringBuilder("", 1024)
        Dim l_strSqlOrder As New StringBuilder("", 1024)
        Dim l_adoConnection As New ADODB.Connection
        Dim l_adoCommand As New ADODB.Command
        Dim l_adoRecordSet As ADODB.Recordset = Nothing
        Dim l_oOption As New Hashtable(12)
        Dim l_lngIndex As Integer
        Dim l_oEnum As IDictionaryEnumerator = Nothing
        Dim l_strSqlWhereRq As New StringBuilder("", 512)

        ' Starts as an empty string and is replaced only after the whole page has been built. If
        ' the catch path returns without throwing, the caller gets this empty string.
        ImplLstFile = ""
        Try
            ' Initialiser les paramètres de la sql choisie
            Try
                InitCommand(l_adoCommand, True)
                l_adoConnection.CursorLocation = CursorLocationEnum.adUseClient
                l_adoConnection.Open(Dsn_Fi)
                InitConnection(l_adoConnection)
                l_adoCommand.ActiveConnection = l_adoConnection
                '*************************
                '****DEBUT P13_CL_0012****
                '*************************
                If p_iFilterId > 0 Then
                    ' The extra conditions from the saved filter are appended to p_strSqlWhere
                    ' itself, so both the count query and the page query carry them.
                    FormatRequest(l_adoCommand, p_iFilterId, l_strSqlWhereRq)
                    p_strSqlWhere = p_strSqlWhere + l_strSqlWhereRq.ToString
                End If
                ' Repeats the rights joins and the mode and direction filters of the page query,
                ' so the total given to GetPagination is taken over the same WMFILE rows the user
                ' may see.
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from WMFILE,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
                ' Doubling each single quote keeps the user name inside one SQL string literal;
                ' for example a'b becomes a''b.
                l_strSqlCount.Append(Replace(User_Name, "'", "''"))
                l_strSqlCount.Append("' ) T WHERE ")
                l_strSqlCount.Append(" WMRIGHTENTITY.VPNAME = WMFILE.VPNAME")
                l_strSqlCount.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
                l_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME")
                l_strSqlCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
                l_strSqlCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
                l_strSqlCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                l_strSqlCount.Append(" AND WMFILE.CONTRACTMODE = ")
                l_strSqlCount.Append(p_strContratMode)
                l_strSqlCount.Append(" AND WMFILE.SENS = ")
                l_strSqlCount.Append(p_strContratSens)
                ' Appended directly after the SENS value, so p_strSqlWhere must be empty or begin
                ' with a connector such as " AND".
                l_strSqlCount.Append(p_strSqlWhere)
                ' The lstfield header records which field id the list is sorted on and in which
                ' direction. With no field id, the default id depends on the direction. Only the
                ' exact string "0" takes the first branch, so "00" is treated like any other
                ' direction.
                If String.IsNullOrEmpty(p_strFieldId) Then
                    'Tri par defaut par REFTFI
                    If String.Compare(p_strContratSens, "0") = 0 Then
                        'Entree
                        l_strXml.Append("<lstfield filedid=""2000"" orderby=""desc"">")
                    Else
                        'Sortie
                        l_strXml.Append("<lstfield filedid=""2001"" orderby=""desc"">")
                    End If
                Else
                    'Tri et chaine par defaut
                    l_strXml.Append("<lstfield ")
                    l_strXml.Append("filedid=""")
                    l_strXml.Append(p_strFieldId)
                    l_strXml.Append(""" orderby=""")
                    l_strXml.Append(p_strOrderBy)
                    l_strXml.Append(""">")
                End If

                ' The closing tag is appended only after this call, so anything m_GetField writes
                ' into l_strXml ends up inside lstfield.
                m_GetField(l_objField, "FILE", p_iModelId.ToString, l_strXml, l_strSqlfield, l_adoCommand)
                l_strXml.Append("</lstfield>")
                ' For direction "0", REFTFI and CORRID are forced into the select list even when
                ' the model did not choose them.
                If String.Compare(p_strContratSens, "0") = 0 Then
                    'Entree
                    If Not l_objField.ContainsValue("2000") Then
                        'Ajout du champs REFTFI dans la selection
                        l_strSqlfield.Append(",WMFILE.REFTFI")
                        ' The BIS suffix keeps a forced column apart from one the model chose.
                        ' ContainsValue("2000") stays false for it, and its col element carries
                        ' "2000BIS" as its i attribute.
                        l_objField.Add("REFTFI", "2000BIS")
                    End If
                    If Not l_objField.ContainsValue("2008") Then
                        'Ajout du champs CORRID dans la selection
                        l_strSqlfield.Append(",WMFILE.CORRID")
                        l_objField.Add("CORRID", "2008BIS")
                    End If

                End If

                ' IDFIC is always present after this block, and the outer join on AFLISTANOVIR
                ' below uses WMFILE.IDFIC.
                If Not l_objField.ContainsValue("2001") Then
                    'Ajout du champs IDFIC dans la selection
                    l_strSqlfield.Append(",WMFILE.IDFIC")
                    l_objField.Add("IDFIC", "2001BIS")
                End If
                'For additional field PSWCAN STAT
                If l_objField.ContainsValue("2013") Then
                    ' Hashtable.Add throws on a duplicate key, so STATUS is added only when no id
                    ' already maps to it.
                    If Not l_objField.ContainsValue("2010") Then
                        ' m_GetField doesn't take STATUS field due to PSW RXM
                        l_strSqlfield.Append(",WMFILE.STATUS")
                        l_objField.Add("STATUS", "2010BIS")
                    End If
                End If
                If l_objField.ContainsValue("2014") Then
                    If Not l_objField.ContainsValue("2015") Then
                        l_strSqlfield.Append(",WMFILE.DEVREF")
                        ' DEVREF is stored under the plain id "2015", not a BIS id. The AMOUNT
                        ' branch of the row loop reads the DEVREF column, so that column must be
                        ' in the select list whenever AMOUNT is.
                        l_objField.Add("DEVREF", "2015")
                    End If
                    ' Also checks "2010BIS", because the block above may already have added the
                    ' STATUS key; a second Add of that key would throw.
                    If Not l_objField.ContainsValue("2010") And Not l_objField.ContainsValue("2010BIS") Then
                        l_strSqlfield.Append(",WMFILE.STATUS")
                        l_objField.Add("STATUS", "2010BIS")
                    End If
                End If

                ' AFSTATUS comes first and is 0, not null, when no AFLISTANOVIR row matches. This
                ' lets the row loop write a number in every row.
                l_strSqlOrder.Append(" select CASE WHEN AFLISTANOVIR.STATUS IS NULL THEN 0 ELSE AFLISTANOVIR.STATUS END AS AFSTATUS,")
                l_strSqlOrder.Append(l_strSqlfield.ToString)
                l_strSqlOrder.Append("  from WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
                l_strSqlOrder.Append(Replace(User_Name, "'", "''"))
                ' The left outer join keeps WMFILE rows that have no AFLISTANOVIR match. A match
                ' needs the same IDFIC or the same REFTFI, and a STATUS in the listed set.
                l_strSqlOrder.Append("' ) T, WMFILE LEFT OUTER JOIN AFLISTANOVIR ON (WMFILE.IDFIC = AFLISTANOVIR.ID_FIC OR WMFILE.REFTFI = AFLISTANOVIR.REF_TFI) AND AFLISTANOVIR.STATUS IN (10012,10013,10014,10015,10016) WHERE ")
                l_strSqlOrder.Append(" WMRIGHTENTITY.VPNAME = WMFILE.VPNAME")
                l_strSqlOrder.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
                l_strSqlOrder.Append(" AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME")
                l_strSqlOrder.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
                l_strSqlOrder.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
                l_strSqlOrder.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID  ")
                l_strSqlOrder.Append(" AND WMFILE.CONTRACTMODE = ")
                l_strSqlOrder.Append(p_strContratMode)
                l_strSqlOrder.Append(" AND WMFILE.SENS = ")
                l_strSqlOrder.Append(p_strContratSens)
                l_strSqlOrder.Append(p_strSqlWhere)
                If String.IsNullOrEmpty(p_strFieldId) Then
                    l_strSqlOrder.Append(" order by REFTFI DESC")
                Else
                    ' The requested field id is used for sorting only if it maps to a selected
                    ' column; otherwise the list falls back to REFTFI DESC. The sort column name
                    ' comes from the hashtable key, not from the caller.
                    If l_objField.ContainsValue(p_strFieldId) Then
                        l_oEnum = l_objField.GetEnumerator
                        While l_oEnum.MoveNext()
                            If String.Compare(l_oEnum.Value.ToString, p_strFieldId) = 0 Then
                                l_strSqlOrder.Append(" order by WMFILE.")
                                l_strSqlOrder.Append(l_oEnum.Key.ToString)
                                l_strSqlOrder.Append(" ")
                                ' The direction is appended only when, after trimming, it equals
                                ' ASC or DESC in any letter case; for example " desc" passes. Any
                                ' other value leaves the direction out, so the database's default
                                ' order applies.
                                If String.Compare(Trim(p_strOrderBy), "ASC", True) = 0 OrElse String.Compare(Trim(p_strOrderBy), "DESC", True) = 0 Then
                                    l_strSqlOrder.Append(p_strOrderBy)
                                End If
                            End If
                        End While
                    Else
                        l_strSqlOrder.Append(" order by REFTFI DESC")
                    End If
                End If
                'Compte Elmnt
                l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strSqlCount.ToString, l_adoCommand, ""))

                ' Pagination runs the count query through the same command before this point. The
                ' page query's CommandText is therefore set only after GetPagination has returned.
                l_adoCommand.CommandText = LimitSql(l_strSqlOrder.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)
                ' The builder is emptied once CommandText holds the text.
                l_strSqlOrder.Remove(0, l_strSqlOrder.Length)
                l_adoRecordSet = l_adoCommand.Execute()

                'Bindind information
                If Not l_adoRecordSet.EOF Then
                    l_strXml.Append("<lstfile>")
                    While Not l_adoRecordSet.EOF
                        l_strXml.Append("<row>")
                        For l_lngIndex = 0 To l_adoRecordSet.Fields.Count - 1
                            ' Column names are compared exactly, including letter case. Each named
                            ' column gets its own formatting, and all other columns are written as
                            ' plain text.
                            If String.Compare(l_adoRecordSet.Fields(l_lngIndex).Name(), "AMOUNT") = 0 Then
                                If l_adoRecordSet.Fields.Item("AMOUNT").Value IsNot DBNull.Value Then
                                    l_strXml.Append("<col i=""")
                                    ' When the column name is not a key in l_objField, the lookup
                                    ' gives Nothing and the i attribute is written empty.
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[")
                                    ' The amount is converted, rounded to 3 decimals, then
                                    ' formatted with the row's DEVREF; for example 12.34567
                                    ' becomes 12.346 before formatting.
                                    l_strXml.Append(FormatISOAmount(l_adoRecordSet.Fields.Item("DEVREF").Value.ToString, Math.Round(AmountToDbl(l_adoRecordSet.Fields(l_lngIndex).Value.ToString), 3)))
                                    l_strXml.Append("]]></col>")
                                Else
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[]]></col>")
                                End If
                            ElseIf String.Compare(l_adoRecordSet.Fields(l_lngIndex).Name(), "AFSTATUS") = 0 Then
                                ' AFSTATUS uses the fixed id "100ANOCOM" instead of a lookup,
                                ' because it is not a WMFILE field and is not in l_objField.
                                l_strXml.Append("<col i=""100ANOCOM""><![CDATA[")
                                l_strXml.Append(l_adoRecordSet.Fields(l_lngIndex).Value.ToString)
                                l_strXml.Append("]]></col>")
                            ElseIf String.Compare(l_adoRecordSet.Fields(l_lngIndex).Name(), "STATUS_DATE") = 0 Then
                                If l_adoRecordSet.Fields(l_lngIndex).Value() Is DBNull.Value Then
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[]]></col>")
                                ElseIf (GetThreadLocale() = 1033) Then ' BUG11145
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[")
                                    ' The value is first turned into text and parsed back with
                                    ' Date.Parse, so the parse depends on the current culture.
                                    l_strXml.Append(Date.Parse(l_adoRecordSet.Fields(l_lngIndex).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                                    l_strXml.Append("]]></col>")
                                Else
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[")
                                    l_strXml.Append(Date.Parse(l_adoRecordSet.Fields(l_lngIndex).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                                    l_strXml.Append("]]></col>")
                                End If
                            ElseIf String.Compare(l_adoRecordSet.Fields(l_lngIndex).Name(), "DATEEXEC") = 0 Then
                                If l_adoRecordSet.Fields(l_lngIndex).Value() Is DBNull.Value Then
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[]]></col>")
                                Else
                                    ' P0020_CL_PSW_0090
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                    l_strXml.Append("""><![CDATA[")
                                    ' DATEEXEC is stored as an integer day number. CInt throws on
                                    ' a value that cannot convert, and the whole call then fails
                                    ' with [26002].
                                    l_strXml.Append(GetDateFromJulian(CInt(l_adoRecordSet.Fields(l_lngIndex).Value)))
                                    l_strXml.Append("]]></col>")
                                End If
                            ElseIf String.Compare(l_adoRecordSet.Fields(l_lngIndex).Name(), "SQLROWNUM") <> 0 Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_objField(l_adoRecordSet.Fields(l_lngIndex).Name()))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append(l_adoRecordSet.Fields(l_lngIndex).Value.ToString)
                                l_strXml.Append("]]></col>")
                            End If
                        Next
                        l_strXml.Append("</row>")
                        'Enreg. Suivant de la table 
                        l_adoRecordSet.MoveNext()
                    End While
                    l_strXml.Append("</lstfile>")
                End If

                ' The success path closes the recordset and the connection itself. The catch path
                ' hands them to FreeDbContext with 0, because no transaction is begun here.
                l_adoRecordSet.Close()
                l_adoRecordSet = Nothing
                l_adoCommand = Nothing
                l_adoConnection.Close()
                l_adoConnection = Nothing

                ImplLstFile = l_strXml.ToString()
            Catch p_oEx As Exception
                FreeDbContext(l_adoRecordSet, l_adoCommand, l_adoConnection, 0)
                ' WriteStackTrace is shared state. Only the first failure sends the stack trace,
                ' inside an XML comment; later failures send just the message.
                If Not WriteStackTrace Then
                    WriteStackTrace = True
                    RaiseComException("[26002]" & p_oEx.Message & "<!--" & p_oEx.StackTrace & "-->")
                Else
                    RaiseComException("[26002]" & p_oEx.Message())
                End If
            End Try
        Finally

            ' Runs on both paths and releases the builders; l_strXml is left alone because its
            ' text may already be the result.
            l_strSqlCount = Nothing
            l_strSqlOrder = Nothing
            l_objField = Nothing
            l_strSqlfield = Nothing
            l_oEnum = Nothing
            l_strSqlWhereRq = Nothing
        End Try

    End Function

    ' Convertir une date en valeur julian
    Public Function ImplConvertDateToJulian(ByVal p_oDate As String) As Integer
        ' The result is this base plus the whole days since 1970-01-01; for example 2 January 1970
        ' gives 2440588 + 1 = 2440589, and earlier dates give smaller numbers.
        Dim l_iJulianRef As Integer = 2440588 'Julian date for 1970-01-01
        Dim l_oJulianDate As System.DateTime = System.DateTime.MinValue
        Dim l_oRefDate As System.DateTime = System.DateTime.MinValue
        Dim l_iDay As Integer
        Dim l_strDate As String()
        Try
            l_oRefDate = New System.DateTime(1970, 1, 1)
            ' The input must have three parts separated by '/', with the year in the third. Fewer
            ' parts or non-numeric parts throw, and the call fails with [26018].
            l_strDate = p_oDate.Split("/"c)
            ' When GetThreadLocale returns 1033 the text is read as month/day/year, otherwise as
            ' day/month/year; so "03/04/2020" is 4 March under 1033 and 3 April otherwise.
            If (GetThreadLocale() = 1033) Then
                l_oJulianDate = New System.DateTime(CInt(l_strDate(2)), CInt(l_strDate(0)), CInt(l_strDate(1)))
            Else
                l_oJulianDate = New System.DateTime(CInt(l_strDate(2)), CInt(l_strDate(1)), CInt(l_strDate(0)))
            End If

            ' Both dates are at midnight, so the subtraction gives a whole number of days.
            l_iDay = (l_oJulianDate - l_oRefDate).Days
            Return l_iJulianRef + l_iDay

        Catch p_oEx As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26018]" & p_oEx.Message & "<!--" & p_oEx.StackTrace & "-->")
            Else
                RaiseComException("[26018]" & p_oEx.Message())
            End If
        Finally
            l_oJulianDate = System.DateTime.MinValue
            l_oRefDate = System.DateTime.MinValue
            l_strDate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the ARC_FIC.INFO_COMP blob of one archive into an infosign element. The command
    ''' belongs to the caller: its CommandText is overwritten, and its connection is left open. The
    ''' result always holds infosign; a row element appears only when the archive exists, and the
    ''' detail elements only when INFO_COMP is not null.
    ''' </summary>
    Private Function m_GetInfoSign(ByVal p_strIDFICARCVFS As String, ByRef p_oCmd As Command) As String
        'BEGIN Récupérer les informations complémmentaires
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_adoRecordSet As Recordset = Nothing
        Dim l_oListInfo As StringBuilder = New StringBuilder("", 4096)
        Dim l_oInfo As Infos_Complement
        Dim l_oHandle As GCHandle

        m_GetInfoSign = ""
        Try
            '*************************
            '****DEBUT P13_CL_0012****
            '*************************
            l_strSQL.Append("SELECT INFO_COMP FROM ARC_FIC WHERE ARC_FIC.ID_ARC = '")
            ' Quotes are doubled so the id stays one SQL string literal.
            l_strSQL.Append(Replace(p_strIDFICARCVFS, "'", "''"))
            l_strSQL.Append("'")

            'affection de la requete
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            l_adoRecordSet = p_oCmd.Execute

            ' Parse informations complémentaires
            ' 1: Info supplémentaires signataires
            l_oListInfo.Append("<infosign>")

            ' Only the first returned row is read.
            If Not l_adoRecordSet.EOF Then
                l_oListInfo.Append("<row>")
                If l_adoRecordSet.Fields.Item("INFO_COMP").Value IsNot DBNull.Value Then
                    ' The byte array is pinned so the garbage collector cannot move it while its
                    ' address is read. PtrToStructure reads the structure's full declared size, so
                    ' the blob must be at least that long.
                    l_oHandle = GCHandle.Alloc(CType(l_adoRecordSet.Fields.Item("INFO_COMP").Value, Byte()), GCHandleType.Pinned)
                    l_oInfo = CType(Marshal.PtrToStructure(l_oHandle.AddrOfPinnedObject, GetType(Infos_Complement)), Infos_Complement)
                    ' The handle is freed as soon as the structure has been copied out, because
                    ' later steps read only the managed copy.
                    l_oHandle.Free()

                    ' Application d'envoi
                    l_oListInfo.Append("<app><![CDATA[")
                    l_oListInfo.Append(l_oInfo.szApp)
                    l_oListInfo.Append("]]></app>")

                    ' Numero archive
                    l_oListInfo.Append("<archnum>")
                    l_oListInfo.Append(l_oInfo.dwReference)
                    l_oListInfo.Append("</archnum>")

                    ' Nombre total de signature d'encaissement
                    l_oListInfo.Append("<nbsign>")
                    l_oListInfo.Append(l_oInfo.bNbPtr)
                    l_oListInfo.Append("</nbsign>")

                    ' Premier signataire
                    l_oListInfo.Append("<name1><![CDATA[")
                    l_oListInfo.Append(l_oInfo.szPtr1)
                    l_oListInfo.Append("]]></name1>")
                    l_oListInfo.Append("<date1>")
                    ' Signature dates are stored as day numbers and converted by
                    ' GetDateFromJulian. The signature times in the structure are not written.
                    l_oListInfo.Append(GetDateFromJulian(l_oInfo.dwSignDate1))
                    l_oListInfo.Append("</date1>")

                    ' Second signataire
                    l_oListInfo.Append("<name2><![CDATA[")
                    l_oListInfo.Append(l_oInfo.szPtr2)
                    l_oListInfo.Append("]]></name2>")
                    l_oListInfo.Append("<date2>")
                    l_oListInfo.Append(GetDateFromJulian(l_oInfo.dwSignDate2))
                    l_oListInfo.Append("</date2>")


                    ' Nombre de REM encaissées
                    l_oListInfo.Append("<nbrem>")
                    l_oListInfo.Append(l_oInfo.dwRemSigne)
                    l_oListInfo.Append("</nbrem>")

                    ' Nombre de REC encaissées
                    l_oListInfo.Append("<nbrec>")
                    l_oListInfo.Append(l_oInfo.dwRecSigne)
                    l_oListInfo.Append("</nbrec>")

                    ' Nombre de REM rejetées
                    l_oListInfo.Append("<nbremrej>")
                    l_oListInfo.Append(l_oInfo.dwRemRejet)
                    l_oListInfo.Append("</nbremrej>")

                    ' Nombre de REC rejetées
                    l_oListInfo.Append("<nbrecrej>")
                    l_oListInfo.Append(l_oInfo.dwRecRejet)
                    l_oListInfo.Append("</nbrecrej>")

                    ' Nombre de REM refusées
                    l_oListInfo.Append("<nbremref>")
                    l_oListInfo.Append(l_oInfo.dwRemRefus)
                    l_oListInfo.Append("</nbremref>")

                    ' Nombre de REC refusées
                    l_oListInfo.Append("<nbrecref>")
                    l_oListInfo.Append(l_oInfo.dwRecRefus)
                    l_oListInfo.Append("</nbrecref>")

                End If
                l_oListInfo.Append("</row>")
            End If

            l_oListInfo.Append("</infosign>")

            l_adoRecordSet.Close()
            l_adoRecordSet = Nothing

            m_GetInfoSign = l_oListInfo.ToString()
        Catch p_oEx As Exception
            ' Command and connection are passed as Nothing, because they belong to the caller and
            ' must stay usable.
            FreeDbContext(l_adoRecordSet, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26016]" & p_oEx.Message & "<!--" & p_oEx.StackTrace & "-->")
            Else
                RaiseComException("[26016]" & p_oEx.Message())
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Function

    ' DEBUT P 0017_PSW_CL_02 Controle contribuante
    Private Function m_GetEventExitPostTrf(ByVal p_strNUMREQINT As String, ByRef p_oCmd As Command) As String
        ' Returns the EVENT rows of module 'P5CCOM' for one internal request, newest first, each
        ' bound into a row element inside exit. With no events the result is "<exit></exit>". Like
        ' m_GetInfoSign, it overwrites the caller's CommandText.
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_adoRecordSet As Recordset = Nothing
        Dim l_strEventsExitPostTrfStxt As New StringBuilder("", 4096)

        m_GetEventExitPostTrf = ""
        Try
            '*************************
            '****DEBUT P13_CL_0012****
            '*************************
            l_strSQL.Append("SELECT EVENT.* FROM EVENT,HST_TRF WHERE HST_TRF.NUMREQINT = EVENT.IDINT AND NOMMODULE = 'P5CCOM'")
            l_strSQL.Append(" AND HST_TRF.NUMREQINT = '")
            ' Quotes are doubled so the request number stays one SQL string literal.
            l_strSQL.Append(Replace(p_strNUMREQINT, "'", "''"))
            l_strSQL.Append("'")
            l_strSQL.Append(" ORDER BY EVENT.DATETIME_EVT DESC")
            '*************************
            '******FIN P13_CL_0012****
            '*************************

            'affection de la requete
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            l_adoRecordSet = p_oCmd.Execute

            ' Binding Data
            l_strEventsExitPostTrfStxt.Append("<exit>")
            While Not l_adoRecordSet.EOF
                l_strEventsExitPostTrfStxt.Append("<row>")
                ' DbDataBinding appends the current record's columns inside the row element opened
                ' just before.
                DbDataBinding(l_strEventsExitPostTrfStxt, l_adoRecordSet, True, False)
                l_strEventsExitPostTrfStxt.Append("</row>")
                l_adoRecordSet.MoveNext()
            End While
            l_strEventsExitPostTrfStxt.Append("</exit>")

            l_adoRecordSet.Close()
            l_adoRecordSet = Nothing

            m_GetEventExitPostTrf = l_strEventsExitPostTrfStxt.ToString()
        Catch p_oEx As Exception
            FreeDbContext(l_adoRecordSet, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26004]" & p_oEx.Message & "<!--" & p_oEx.StackTrace & "-->")
            Else
                RaiseComException("[26004]" & p_oEx.Message())
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Appends a day filter on WMSTATUS_S_TFI.STATUS_DATE, compared without its time part. With
    ''' p_bDayOnly True it keeps exactly the day p_iNbDay days ago; otherwise it keeps that day and
    ''' everything after it. For example, 7 with False keeps the last seven days and today. The
    ''' fragment starts with " AND", so the caller must already have a WHERE.
    ''' </summary>
    Private Sub m_GetDayRq(ByVal p_iNbDay As Integer, ByRef p_strSQL As StringBuilder, Optional ByVal p_bDayOnly As Boolean = True)
        Dim l_strDayOperator As String
        If p_bDayOnly Then
            l_strDayOperator = "="
        Else
            l_strDayOperator = ">="
        End If
        'Requete servicable pour Oracle et SQLServer
        'Current day + p_iNbDay
        If Dsn_FiType = 2 Then
            p_strSQL.Append(" AND trunc(WMSTATUS_S_TFI.STATUS_DATE) ")
            p_strSQL.Append(l_strDayOperator)
            p_strSQL.Append(" trunc(SYSDATE) - ")
            p_strSQL.Append(p_iNbDay)
        Else
            p_strSQL.Append(" AND CAST(FLOOR(CAST(WMSTATUS_S_TFI.STATUS_DATE AS float)) AS datetime) ")
            p_strSQL.Append(l_strDayOperator)
            p_strSQL.Append(" CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
            p_strSQL.Append(p_iNbDay)
        End If
    End Sub

    ''' <summary>
    ''' Appends a filter that keeps status dates falling in the same year and ISO week as the date
    ''' p_iNbWeek weeks ago; 0 means the current week. Like m_GetDayRq, it starts with " AND".
    ''' </summary>
    Private Sub m_GetWeekRq(ByVal p_iNbWeek As Integer, ByRef p_strSQL As StringBuilder)

        ' The branch for type 2 uses the 'IW' format for the ISO week. The other branch calls
        ' dbo.ISOweek, which must exist in that database.
        If Dsn_FiType = 2 Then
            p_strSQL.Append(" AND to_number(to_char(WMSTATUS_S_TFI.STATUS_DATE,'YYYY')) = to_number(to_char(SYSDATE - 7*")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",'YYYY')) AND to_number(to_char(WMSTATUS_S_TFI.STATUS_DATE,'IW')) = to_number(to_char(SYSDATE - 7*")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",'IW'))")
        Else
            p_strSQL.Append(" AND year(WMSTATUS_S_TFI.STATUS_DATE) = year(dateadd(wk,-")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",getdate())) AND  dbo.ISOweek(WMSTATUS_S_TFI.STATUS_DATE) = dbo.ISOweek(dateadd(wk,-")
            p_strSQL.Append(p_iNbWeek)
            p_strSQL.Append(",getdate())) ")
        End If
    End Sub


    ' FIN P 0017_PSW_CL_02

End Class
