Imports ADODB
Imports COMMONPAY


Partial Public Class ImplWMRPT
    Inherits BASE

#Region "Declaration des fonstions/sub Web Method"

    ''-----------------------------------------------------------------------
    '''<summary>
    ''' Cette méthode permet de récupérer une liste résumant les rapports
    ''' </summary>
    '''<param name="p_strField" >Listes des champs à récupérer</param>
    '''<param name="p_strCurrentPage" >Page courante</param>
    '''<param name="p_strPageSize" >Taille d'une page</param>
    '''<param name="p_strWhere" >liste des conditions a appliquer sur la requete sql</param>
    '''<param name="p_strOrderBy" >Ordre de trie</param>
    '''<returns>Tableau des rapports</returns>
    ''-----------------------------------------------------------------------
    Public Function ImplRptSelect(ByVal p_strField As String, _
                                  ByVal p_strCurrentPage As String, _
                                  ByVal p_strPageSize As String, _
                                  ByVal p_strWhere As String, _
                                  ByVal p_strOrderBy As String) As String

        Dim l_strXml As New System.Text.StringBuilder("", 4096)
        Dim l_strOneRowXml As String
        Dim l_i As Integer = 0

        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_strSql As New System.Text.StringBuilder("", 1024)
        Dim l_oRs As Recordset = Nothing
        Dim l_strCountSql As New System.Text.StringBuilder("", 1024)

        l_strOneRowXml = ""
        Try
            'Init Command
            InitCommand(l_oDbCommand, True)
            'Ouverture de la connexion
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            'Affectation de la connexion à la commande 
            l_oDbCommand.ActiveConnection = l_oDbConnection
            'appel de la méthode permettant de récupérer les droits en modification d'un utilisateur
            If Reading_Privilege = True AndAlso Writting_Privilege = True Then
                'ajout du tag indiquant que l'utilisateur posséde le droit en lecture/modification
                l_strXml.Append("<rwprivilege/>")
            End If

            'Construction de la requete liste
            m_GetSql(p_strField, l_strSql, l_strCountSql, p_strWhere, p_strOrderBy)

            'Get pagination info
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString, l_oDbCommand, ""))

            ''''''''''''''''''
            'Valeurs de champs'
            ''''''''''''''''''
            'affectation de la requete sql a la commande
            l_oDbCommand.CommandText = l_strSql.ToString
            l_oRs = l_oDbCommand.Execute
            l_strXml.Append("<list>")
            If Not l_oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                End If
                While (Not l_oRs.EOF) AndAlso (l_i < CInt(p_strPageSize))
                    'ic the table return only one record and the user does not have right to access
                    If l_oRs.Fields.Count = 1 Then
                        l_strXml.Append("<item>")
                        l_strXml.Append("<id><![CDATA[")
                        l_strXml.Append(l_oRs.Fields("ID").Value.ToString.Trim)
                        l_strXml.Append("]]></id>")
                        l_strXml.Append("</item>")
                    Else
                        l_strXml.Append("<item>")
                        l_strXml.Append("<id><![CDATA[")
                        l_strXml.Append(l_oRs.Fields("ID").Value.ToString.Trim)
                        l_strXml.Append("]]></id>")
                        l_strXml.Append("<libelle><![CDATA[")
                        l_strXml.Append(l_oRs.Fields("LABEL").Value.ToString)
                        l_strXml.Append("]]></libelle>")
                        l_strXml.Append("</item>")
                    End If
                    l_i += 1
                    l_oRs.MoveNext()
                End While
            End If

            l_strXml.Append("</list>")
            'Fermeture de l'enregistrement
            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            'Fermeture de la connexion
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            l_strOneRowXml = l_strXml.ToString
        Catch ex As Exception
            'libére les objets utilisés
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)

            'teste si la trace a déja éténvoyée
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28002]" + ex.Message + "<!--" + ex.StackTrace + "-->")

            Else
                RaiseComException("[28002]" + ex.Message)

            End If
        Finally
            l_strXml = Nothing
            l_strSql = Nothing
        End Try

        Return l_strOneRowXml
    End Function

    ''-----------------------------------------------------------------------
    '''<summary>
    ''' Cette méthode permet de retourner le template du résultat afficher par le rapport 
    ''' </summary>
    '''<param name="p_strCmd">Commande utiliser ( ADDRPT , MODRPT )</param>
    '''<param name="p_strIdRpt">Identifiant du rapport</param>
    '''<returns>un xml du template du rapport voulu </returns>
    ''-----------------------------------------------------------------------
    Public Function ImplViewRptTemplate(ByVal p_strCmd As String, _
                               ByVal p_strIdRpt As String) As String

        Dim l_strXml As New System.Text.StringBuilder("", 4096)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_strOneRowXml As String

        l_strOneRowXml = ""

        Try

            'Init Command
            InitCommand(l_oDbCommand, True)
            'Ouverture de la connexion
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            'Affectation de la connexion à la commande 
            l_oDbCommand.ActiveConnection = l_oDbConnection

            l_strXml.Append("<cmd>" & p_strCmd & "</cmd>")

            'appel de la fonction récupérant la liste des notifications
            GetLstNotif(l_oDbCommand, l_strXml, Entity_Name)

            'debut de la balise value
            l_strXml.Append("<values>")
            If Not String.Compare(p_strCmd, "ADDRPT") = 0 Then
                'ajout du template dans le cas de modification 
                If String.Compare(p_strCmd, "MODRPT") = 0 Then
                    m_ViewModRptTemplate(l_oDbCommand, l_strXml, p_strIdRpt)
                End If
            End If
            'fin de la balise values
            l_strXml.Append("</values>")


            l_oDbCommand = Nothing
            'Fermeture de la connexion
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            l_strOneRowXml = l_strXml.ToString

        Catch ex As Exception
            'libére les objets utilisés
            Dim l_oRs As Recordset = Nothing
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)

            'teste si la trace a déja éténvoyée
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[28001]" + ex.Message)

            End If
        Finally
            l_strXml = Nothing
        End Try

        Return l_strOneRowXml
    End Function

    ''-----------------------------------------------------------------------
    '''<summary>
    ''' Cette méthode permet de récupérer une liste résumant les rapports
    ''' </summary>
    '''<param name="p_strCurrentPage" >Page courante</param>
    '''<param name="p_strPageSize" >Taille d'une page</param>
    '''<param name="p_strNbRef" >Nombre d'element selectionner support au modifie,supprimer</param>
    '''<param name="p_strNbRefRmv" >Nombre d'element supprimer support au modifie,supprimer</param>
    '''<param name="p_NbRefAll" >Nombre d'element total de la liste  support au modifie,supprimer</param>
    '''<returns>Tableau des rapports</returns>
    ''-----------------------------------------------------------------------
    Public Function ImplLstRptTemplate(ByVal p_strCurrentPage As String, _
                                      ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

        Dim l_strXml As New System.Text.StringBuilder("", 4096)

        Dim l_strSql As New System.Text.StringBuilder("", 1024)
        Dim l_strCountSql As New System.Text.StringBuilder("", 1024)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_i As Integer = 0
        Dim l_strListeIdRpt As New System.Text.StringBuilder("", 256)
        Dim l_strOneRowXml As String

        l_strOneRowXml = ""


        Try

            'Ajout du ChildNode des droits d'accès en lecture,validation,modifie
            If Validating_Privilege = True Then
                'ajout du tag indiquant que l'utilisateur possséde le droit de validation 
                l_strXml.Append("<v/>")
            End If
            'appel de la méthode permettant de récupérer les droits en lecture d'un utilisateur
            If Reading_Privilege = True Then
                'ajout du tag indiquant que l'utilisateur posséde le droit en lecture
                l_strXml.Append("<r/>")
            End If
            'appel de la méthode permettant de récupérer les droits en modification d'un utilisateur
            If Writting_Privilege = True Then
                'ajout du tag indiquant que l'utilisateur posséde le droit en lecture/modification
                l_strXml.Append("<w/>")
            End If


            'Init Command
            InitCommand(l_oDbCommand, True)
            'Ouverture de la connexion
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            'Affectation de la connexion à la commande 
            l_oDbCommand.ActiveConnection = l_oDbConnection

            'Construction de la requete de la liste des rapports
            l_strSql.Append("SELECT WMREPORT.RPTID,WMREPORT.RPTNAME,WMREPORT.RPTTYPE,")
            l_strSql.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN D1.TSHORT WHEN WMREPORT.RPTTYPE = 1 THEN D4.TSHORT WHEN WMREPORT.RPTTYPE = 2 THEN D7.TSHORT ELSE NULL END AS FIRSTGRPBY,")
            l_strSql.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN D2.TSHORT WHEN WMREPORT.RPTTYPE = 1 THEN D5.TSHORT WHEN WMREPORT.RPTTYPE = 2 THEN D8.TSHORT ELSE NULL END AS SECGRPBY,")
            l_strSql.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN D3.TSHORT WHEN WMREPORT.RPTTYPE = 1 THEN D6.TSHORT WHEN WMREPORT.RPTTYPE = 2 THEN D9.TSHORT ELSE NULL END AS FMTTYPE")
            l_strSql.Append(" from WMREPORT ")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D1 ON (D1.RPTID = WMREPORT.RPTID AND D1.RPTDATANAME = 'RPTGRPBY1')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D2 ON (D2.RPTID = WMREPORT.RPTID AND D2.RPTDATANAME = 'RPTGRPBY2')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D3 ON (D3.RPTID = WMREPORT.RPTID AND D3.RPTDATANAME = 'RPTFMTTYPE')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D4 ON (D4.RPTID = WMREPORT.RPTID AND D4.RPTDATANAME = 'RPTGRPBY3')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D5 ON (D5.RPTID = WMREPORT.RPTID AND D5.RPTDATANAME = 'RPTGRPBY4')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D6 ON (D6.RPTID = WMREPORT.RPTID AND D6.RPTDATANAME = 'RPTFMTTYPE1')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D7 ON (D7.RPTID = WMREPORT.RPTID AND D7.RPTDATANAME = 'RPTGRPBY5')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D8 ON (D8.RPTID = WMREPORT.RPTID AND D8.RPTDATANAME = 'RPTGRPBY6')")
            l_strSql.Append("LEFT OUTER JOIN WMREPORTDATA D9 ON (D9.RPTID = WMREPORT.RPTID AND D9.RPTDATANAME = 'RPTFMTTYPE2')")
            l_strSql.Append(" WHERE RPTVUNAME = '")
            l_strSql.Append(m_SqlText(User_Name))
            l_strSql.Append("' AND RPTVPNAME = '")
            l_strSql.Append(m_SqlText(Entity_Name))
            l_strSql.Append("' ORDER BY RPTNAME ASC")

            l_strCountSql.Append("SELECT COUNT(*) AS NUMELMNT FROM WMREPORT")
            l_strCountSql.Append(" WHERE RPTVUNAME = '")
            l_strCountSql.Append(m_SqlText(User_Name))
            l_strCountSql.Append("' AND RPTVPNAME = '")
            l_strCountSql.Append(m_SqlText(Entity_Name))
            l_strCountSql.Append("'")


            l_strXml.Append("<values>")
            l_strXml.Append("<nb_ref><![CDATA[")
            l_strXml.Append(p_strNbRef)
            l_strXml.Append("]]></nb_ref>")
            'ajout du nombre total d'element rmv dans le cas d'une modification 
            l_strXml.Append("<nb_ref_rmv><![CDATA[")
            l_strXml.Append(p_strNbRefRmv)
            l_strXml.Append("]]></nb_ref_rmv>")
            'ajout du nombre total d'element dans le cas d'une modification 
            l_strXml.Append("<nb_ref_all><![CDATA[")
            l_strXml.Append(p_NbRefAll.Trim)
            l_strXml.Append("]]></nb_ref_all>")

            'ajout de la liste des identifiants des rapports trouvés
            l_strXml.Append("<nb_ref_rq><![CDATA[")

            l_strListeIdRpt.Append("SELECT RPTID FROM WMREPORT WHERE ")
            l_strListeIdRpt.Append("RPTVUNAME = '" & m_SqlText(User_Name) & "'")
            l_strListeIdRpt.Append(" AND RPTVPNAME = '" & m_SqlText(Entity_Name) & "'")


            l_strXml.Append(TxtToBase64(l_strListeIdRpt.ToString))
            l_strXml.Append("]]></nb_ref_rq>")

            l_strXml.Append("</values>")

            'Get pagination info
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString, l_oDbCommand, ""))

            l_oDbCommand.CommandText = l_strSql.ToString
            l_oRs = l_oDbCommand.Execute
            l_strXml.Append("<lstrpt>")
            If Not l_oRs.EOF Then

                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                End If

                While (Not l_oRs.EOF) AndAlso (l_i < CInt(p_strPageSize))

                    l_strXml.Append("<row>")
                    'Appel à la méthode de binding
                    DbDataBinding(l_strXml, l_oRs, False, False)
                    l_strXml.Append("</row>")

                    l_i += 1
                    l_oRs.MoveNext()
                End While
            End If

            l_strXml.Append("</lstrpt>")
            'Fermeture de l'enregistrement
            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            'Fermeture de la connexion
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            l_strOneRowXml = l_strXml.ToString

        Catch ex As Exception
            'libére les objets utilisés
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)

            'teste si la trace a déja éténvoyée
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28000]" + ex.Message + "<!--" + ex.StackTrace + "-->")

            Else
                RaiseComException("[28000]" + ex.Message)

            End If
        Finally
            l_strSql = Nothing
            l_strCountSql = Nothing
            l_strXml = Nothing
        End Try

        Return l_strOneRowXml
    End Function

    Private Sub m_GetField(ByRef p_objField As Hashtable, _
                           ByVal p_strDataType As String, _
                           ByVal p_strIdModel As String, _
                           ByRef p_strXml As System.Text.StringBuilder, _
                           ByRef p_strField As System.Text.StringBuilder, _
                           Optional ByRef p_oCmd As Command = Nothing)
        If String.Compare(p_strDataType, "HSTTRS") = 0 Then
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then
                p_strXml.Append("<item i=""4006""/>")
                p_strXml.Append("<item i=""4000""/>")
                p_strXml.Append("<item i=""4002""/>")
                p_strXml.Append("<item i=""4007""/>")
                p_strXml.Append("<item i=""4003""/>")
                p_strXml.Append("<item i=""4001""/>")
                p_strXml.Append("<item i=""4008""/>")
                p_objField.Add("TYPE", "4006")
                p_objField.Add("DATETIME", "4000")
                p_objField.Add("VPNAME", "4002")
                p_objField.Add("VTNAME", "4007")
                p_objField.Add("FUNCNAME", "4003")
                p_objField.Add("DESCTRN", "4001")
                p_objField.Add("VUNAME", "4008")
                p_strField.Append("HST_TRS.TYPE,HST_TRS.DATETIME,HST_TRS.VPNAME,HST_TRS.VTNAME,HST_TRS.FUNCNAME,HST_TRS.DESCTRN,HST_TRS.VUNAME")
            Else
                FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)
            End If
            Return
        End If

        If String.Compare(p_strDataType, "HSTSIGN") = 0 Then
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then
                p_strXml.Append("<item i=""2000""/>")
                p_strXml.Append("<item i=""2012""/>")
                p_strXml.Append("<item i=""2002""/>")
                p_strXml.Append("<item i=""2003""/>")
                p_strXml.Append("<item i=""2004""/>")
                p_strXml.Append("<item i=""2005""/>")
                p_strXml.Append("<item i=""2011""/>")
                p_strXml.Append("<item i=""2014""/>")
                p_strXml.Append("<item i=""2013""/>")
                p_strXml.Append("<item i=""2010""/>")
                p_strXml.Append("<item i=""2020""/>")
                p_objField.Add("REFTFI", "2000")
                p_objField.Add("STATUS_DATE", "2012")
                p_objField.Add("VPNAME", "2002")
                p_objField.Add("TYPEPTC", "2003")
                p_objField.Add("VXNAME", "2004")
                p_objField.Add("VCNAME", "2005")
                p_objField.Add("REFEXT", "2011")
                p_objField.Add("AMOUNT", "2014")
                p_objField.Add("NBR_TRANS", "2013")
                p_objField.Add("STATUS", "2010")
                p_objField.Add("STATUS_VUNAME", "2020")
                p_strField.Append(" WMFILE.REFTFI,WMSTATUS_S_TFI.STATUS_DATE,WMFILE.VPNAME,WMFILE.TYPEPTC,WMFILE.VXNAME,WMFILE.VCNAME,WMFILE.REFEXT,WMFILE.AMOUNT,WMFILE.NBR_TRANS,WMSTATUS_S_TFI.STATUS,WMSTATUS_S_TFI.STATUS_VUNAME")
            Else
                FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)
            End If
            Return
        End If

        'Liste de l'historique des paiements libérés
        If String.Compare(p_strDataType, "HSTPAYTRS") = 0 Then
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then
                p_strXml.Append("<item i=""3005""/>")
                p_strXml.Append("<item i=""3014""/>")
                p_strXml.Append("<item i=""3002""/>")
                p_strXml.Append("<item i=""3003""/>")
                p_strXml.Append("<item i=""3008""/>")
                p_strXml.Append("<item i=""3004""/>")
                p_strXml.Append("<item i=""3009""/>")
                p_strXml.Append("<item i=""3010""/>")
                p_strXml.Append("<item i=""3011""/>")

                p_objField.Add("IDTRSVIR", "3005")
                p_objField.Add("IDREMISE", "3014")
                p_objField.Add("STATUS_DATE", "3002")
                p_objField.Add("OP_DATE", "3003")
                p_objField.Add("REFERENCE", "3008")
                p_objField.Add("AMOUNT", "3004")
                p_objField.Add("STATUS", "3009")
                p_objField.Add("VIR_TYPE", "3010")
                p_objField.Add("STATUS_VUNAME", "3011")


                p_strField.Append(" VIR.IDTRSVIR,VIR.IDREMISE,STATUS_VIR.STATUS_DATE,VIR.OP_DATE,VIR.REFERENCE,VIR.AMOUNT,STATUS_VIR.STATUS,VIR.VIR_TYPE,STATUS_VIR.STATUS_VUNAME")
            Else
                FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)
            End If
            Return
        End If
        If String.Compare(p_strDataType, "HSTPAYRM") = 0 Then
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then
                p_strXml.Append("<item i=""3014""/>")
                p_strXml.Append("<item i=""3002""/>")
                p_strXml.Append("<item i=""3013""/>")
                p_strXml.Append("<item i=""3015""/>")
                p_strXml.Append("<item i=""3009""/>")
                p_strXml.Append("<item i=""3010""/>")
                p_strXml.Append("<item i=""3011""/>")

                p_objField.Add("IDREMISE", "3014")
                p_objField.Add("STATUS_DATE", "3002")
                p_objField.Add("LIB_REMISE", "3013")
                p_objField.Add("TOTARITH", "3015")
                p_objField.Add("STATUS", "3009")
                p_objField.Add("VIR_TYPE", "3010")
                p_objField.Add("STATUS_VUNAME", "3011")

                p_strField.Append(" REMISE.IDREMISE,STATUS_REMISE.STATUS_DATE,REMISE.LIB_REMISE,(SELECT SUM(VIR.AMOUNT)FROM VIR WHERE VIR.IDREMISE = REMISE.IDREMISE) AS TOTARITH,STATUS_REMISE.STATUS,REMISE.VIR_TYPE,STATUS_REMISE.STATUS_VUNAME")
            Else
                FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)
            End If
            Return
        End If
    End Sub


    ''-----------------------------------------------------------------------
    '''<summary>
    ''' Cette méthode permet de récupérer une liste de operation de la fonctionnalité onlinebanking
    ''' </summary>
    '''<param name="p_strWhere" >Where de la requete sql</param>
    '''<param name="p_strCurrentPage" >Page courante</param>
    '''<param name="p_strPageSize" >Taille d'une page</param>
    '''<param name="p_strFieldId" >Identifiant du champs de trie</param>
    '''<param name="p_strOrderBy" >Ordre de trie</param>
    '''<param name="p_iFilterId" >Identifiant du filtre</param>
    '''<param name="p_iModelId" >Identifiant du model</param>
    '''<returns>Tableau de résultat de l'audit </returns>
    ''-----------------------------------------------------------------------
    Public Function ImplAuditUsrOnlineBanking(ByVal p_strWhere As String, _
                             ByVal p_strCurrentPage As String, _
                             ByVal p_strPageSize As String, _
                             ByVal p_strFieldId As String, _
                             ByVal p_strOrderBy As String, _
                             ByVal p_iFilterId As Integer, _
                             ByVal p_iModelId As Integer) As String
        Dim l_strXml As New System.Text.StringBuilder("", 4096)
        Dim l_objField As New Hashtable(12)
        Dim l_strCountSql As New System.Text.StringBuilder("", 1024)
        Dim l_strSelect As New System.Text.StringBuilder("", 1024)
        Dim l_strSql As New System.Text.StringBuilder("", 1024)
        Dim l_strWhereNotValider As New System.Text.StringBuilder("", 1024)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_i As Integer
        Dim l_blnuserXmlData As Boolean = False
        Dim l_enmFieldEnum As System.Collections.IDictionaryEnumerator = Nothing
        Dim l_strFilter As New System.Text.StringBuilder("", 512)
        Dim l_strOneRowXml As String

        l_strOneRowXml = ""

        Try
            'Init Command
            InitCommand(l_oDbCommand, True)
            'Ouverture de la connexion
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            'Affectation de la connexion à la commande 
            l_oDbCommand.ActiveConnection = l_oDbConnection
            'filtre sur les données source
            If p_iFilterId > 0 Then
                'construction de la clause where
                FormatRequest(l_oDbCommand, p_iFilterId, l_strFilter)
                p_strWhere += l_strFilter.ToString
            End If

            l_strCountSql.Append(" select count(*) AS NUMELMNT from HST_TRS,( SELECT distinct {fn rtrim(WMRIGHTENTITY.VPNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID UNION SELECT distinct {fn rtrim(WMRIGHTENTITY.VCNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL) T WHERE ")
            l_strCountSql.Append(" T.VPNAME = {fn rtrim(HST_TRS.VPNAME)}")
            l_strCountSql.Append(p_strWhere)
            'Formatage du select et du where en fonction des informations envoyés par la couche IHM
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strXml.Append("<lstfield filedid=""4000"" orderby=""desc"">")
            Else
                l_strXml.Append("<lstfield ")
                l_strXml.Append("filedid=""")
                l_strXml.Append(p_strFieldId)
                l_strXml.Append(""" orderby=""")
                l_strXml.Append(p_strOrderBy)
                l_strXml.Append(""">")
            End If
            m_GetField(l_objField, "HSTTRS", p_iModelId.ToString, l_strXml, l_strSelect, l_oDbCommand)
            l_strXml.Append("</lstfield>")
            'Formatage du select et du where bis en fonction des informations envoyés par la couche IHM
            If l_objField.ContainsValue("4001") Then
                l_strSelect.Append(",HST_TRS.PTCLIBRC")
                l_objField.Add("PTCLIBRC", "4001BIS")
                l_strSelect.Append(",HST_TRS.SECLIBRC")
                l_objField.Add("SECLIBRC", "4001TER")

            End If
            If l_objField.ContainsValue("4008") Then
                l_blnuserXmlData = True
            End If

            l_strSql.Append(" select ")
            l_strSql.Append(l_strSelect.ToString)
            l_strSql.Append(" from HST_TRS,( SELECT distinct {fn rtrim(WMRIGHTENTITY.VPNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID UNION SELECT distinct {fn rtrim(WMRIGHTENTITY.VCNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL) T WHERE ")
            l_strSql.Append(" T.VPNAME = HST_TRS.VPNAME")
            l_strSql.Append(p_strWhere)
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strSql.Append(" order by DATETIME DESC")
            Else
                If (l_objField.ContainsValue(p_strFieldId) = True) Then
                    l_enmFieldEnum = l_objField.GetEnumerator()
                    While (l_enmFieldEnum.MoveNext())
                        If (String.Compare(l_enmFieldEnum.Value.ToString, p_strFieldId) = 0) Then
                            l_strSql.Append(" order by HST_TRS.")
                            l_strSql.Append(l_enmFieldEnum.Key.ToString)
                            l_strSql.Append(" ")
                            l_strSql.Append(If(String.Compare(p_strOrderBy, "DESC", True) = 0, "DESC", "ASC"))
                        End If
                    End While
                Else
                    l_strSql.Append(" order by DATETIME DESC")
                End If
            End If

            'Get pagination info
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString, l_oDbCommand, ""))

            l_oDbCommand.CommandText = LimitSql(l_strSql.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)
            l_strSql.Remove(0, l_strSql.Length)

            l_oRs = l_oDbCommand.Execute
            If Not l_oRs.EOF Then
                l_strXml.Append("<lstolb>")
                While Not l_oRs.EOF
                    l_strXml.Append("<row>")

                    For l_i = 0 To l_oRs.Fields.Count - 1
                        If String.Compare(l_oRs.Fields(l_i).Name, "DATETIME") = 0 Then
                            If (l_oRs.Fields(l_i).Value Is System.DBNull.Value) Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_objField.Item(l_oRs.Fields(l_i).Name))
                                l_strXml.Append(""">")
                                l_strXml.Append("<![CDATA[")
                                l_strXml.Append("]]>")
                                l_strXml.Append("</col>")
                            Else
                                If (GetThreadLocale() = 1033) Then
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField.Item(l_oRs.Fields(l_i).Name))
                                    l_strXml.Append(""">")
                                    l_strXml.Append("<![CDATA[")
                                    l_strXml.Append(Date.Parse(l_oRs.Fields(l_i).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                                    l_strXml.Append("]]>")
                                    l_strXml.Append("</col>")
                                Else
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_objField.Item(l_oRs.Fields(l_i).Name))
                                    l_strXml.Append(""">")
                                    l_strXml.Append("<![CDATA[")
                                    l_strXml.Append(Date.Parse(l_oRs.Fields(l_i).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                                    l_strXml.Append("]]>")
                                    l_strXml.Append("</col>")
                                End If
                            End If
                        ElseIf String.Compare(l_oRs.Fields(l_i).Name, "SQLROWNUM") <> 0 Then

                            l_strXml.Append("<col i=""")
                            l_strXml.Append(l_objField.Item(l_oRs.Fields(l_i).Name))
                            l_strXml.Append(""">")
                            l_strXml.Append("<![CDATA[")
                            l_strXml.Append(l_oRs.Fields(l_i).Value.ToString)
                            l_strXml.Append("]]>")
                            l_strXml.Append("</col>")
                        End If
                    Next
                    l_strXml.Append("</row>")
                    l_oRs.MoveNext()
                End While
                l_strXml.Append("</lstolb>")
            End If
            'Fermeture Recordset
            l_oRs.Close()
            l_oRs = Nothing
            'on ajout cette condition du faite que l'utilisateur si il a les droit d'accder a cette balise donc il a le droit de visulaition sur uniquement ces operations
            If (l_blnuserXmlData = True) Then
                l_strWhereNotValider.Append(" {fn rtrim(UTILS.VUNAME)} IN (SELECT DISTINCT HST_TRS.VUNAME ")
                l_strWhereNotValider.Append(" FROM HST_TRS,( SELECT distinct {fn rtrim(WMRIGHTENTITY.VPNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID UNION SELECT distinct {fn rtrim(WMRIGHTENTITY.VCNAME)} AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & m_SqlText(User_Name) & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL) T WHERE ")
                l_strWhereNotValider.Append(" T.VPNAME = HST_TRS.VPNAME)")


                m_GetUserXmlData(l_strXml, l_oDbCommand, l_strWhereNotValider)
            End If
            l_oDbCommand = Nothing
            'Fermeture de la connexion
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            l_strOneRowXml = l_strXml.ToString
        Catch ex As Exception
            'libére les objets utilisés
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)

            'teste si la trace a déja éténvoyée
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28012]" + ex.Message + "<!--" + ex.StackTrace + "-->")

            Else
                RaiseComException("[28012]" + ex.Message)

            End If
        Finally
            l_strSelect = Nothing
            l_strSql = Nothing
            l_objField = Nothing
            l_strCountSql = Nothing
            l_enmFieldEnum = Nothing
            l_strFilter = Nothing
            l_strWhereNotValider = Nothing
        End Try

        Return l_strOneRowXml
    End Function


#End Region

    'Double les apostrophes d'une valeur insérée dans une chaîne sql
    Private Shared Function m_SqlText(ByVal p_strValue As String) As String
        If p_strValue Is Nothing Then
            Return p_strValue
        End If
        Return p_strValue.Replace("'", "''")
    End Function


End Class
