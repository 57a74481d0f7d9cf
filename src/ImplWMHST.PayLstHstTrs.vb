Imports COMMONPAY
Imports System.Text
Imports ADODB

Partial Public Class ImplWMHST
    Inherits BASE


#Region "Implementation IWMHST Interface"


    ''' <summary>
    ''' Builds the XML listing of the transfers attached to one history file (PAYCORRID.IDFIC =
    ''' p_strHstId): a &lt;type&gt; element, then pagination XML, then a &lt;lsthsttrs&gt; block
    ''' holding one &lt;row&gt; per transfer on the requested page. The SQL is chosen by the
    ''' VIR_TYPE of the file's first linked transfer. Work runs inside a transaction that is rolled
    ''' back at the end, because the method only reads. p_strSqlWhere is pasted as raw SQL after the
    ''' type filter, so a non-empty value must start with a connector such as " AND ".
    ''' </summary>
    Public Function ImplPayLstHstTrs(ByVal p_strHstId As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
        Dim l_strResult As String = ""
        Dim l_objSQLConn As New Connection
        Dim l_strWorkXml As New StringBuilder("", 4096)
        Dim l_strSqlQuery As New StringBuilder("", 1024)
        Dim l_strSqlCount As New StringBuilder("", 1024)
        Dim l_objSQLCmd As New Command
        ' Nesting level returned by BeginTrans. It stays 0 until the transaction starts, and the
        ' Catch block hands it to FreeDbContext.
        Dim l_lngTransaction As Integer
        ' Shared by the type lookup and the listing query. It is reset to Nothing after each use
        ' so that FreeDbContext only sees a recordset that is still live.
        Dim m_objRs As Recordset = Nothing
        Dim i As Integer
        ' Filled by Recordset.GetRows, so the first dimension is the column index in SELECT order
        ' and the second is the row index within the page.
        Dim l_objValues As Array
        Dim l_S_Date As String
        Dim l_strType As String = ""

        l_lngTransaction = 0
        l_strResult = ""
        Try

            ' The command is initialised before the connection exists; it is bound to the
            ' connection only after Open and InitConnection have run.
            Call Me.InitCommand(l_objSQLCmd, True)
            ' A client-side cursor lets the listing recordset be positioned with Move before
            ' GetRows reads a page.
            l_objSQLConn.CursorLocation = CursorLocationEnum.adUseClient
            ' Dsn_FiType selects the SQL dialect throughout the method. Type 1 uses TOP and gets
            ' the read-uncommitted isolation level, which has to be set before Open. Type 2 uses
            ' rownum. With any other value no type query text is built.
            If Me.Dsn_FiType = 1 Then
                l_objSQLConn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_objSQLConn.Open(Me.Dsn_Fi)
            Call Me.InitConnection(l_objSQLConn)

            l_objSQLCmd.ActiveConnection = l_objSQLConn

            ' The transaction starts before the security check. This means every statement below,
            ' including any issued by m_TestSecurity, runs inside it and is undone by the
            ' rollback.
            l_lngTransaction = l_objSQLConn.BeginTrans
            ' Checked against the history id before any query reads its transfers. The two other
            ' arguments are passed empty here.
            Call Me.m_TestSecurity(l_objSQLCmd, p_strHstId, "", "")

            '---> 
            '---> Recherche du type
            '--->
            If Me.Dsn_FiType = 1 Then
                ' Reads the VIR_TYPE of a single transfer linked to the file. Only that one row's
                ' type drives the branch below, and each listing query then filters on that same
                ' VIR_TYPE.
                l_strSqlQuery.Append(" SELECT TOP 1 VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P ")
                l_strSqlQuery.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR")
            ElseIf Me.Dsn_FiType = 2 Then
                ' Same lookup as the TOP 1 query, written with rownum = 1 to limit it to one row.
                l_strSqlQuery.Append(" SELECT VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P ")
                l_strSqlQuery.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR AND rownum = 1 ")
            End If
            ' The builder is cleared right after its text is copied, so the same StringBuilder can
            ' hold the listing query assembled next.
            l_objSQLCmd.CommandText = l_strSqlQuery.ToString()
            l_strSqlQuery.Remove(0, l_strSqlQuery.Length)
            m_objRs = l_objSQLCmd.Execute()
            ' When the file has no linked transfer, l_strType stays empty. No branch below
            ' matches, the count text stays empty, and the fixed single-page pagination block is
            ' emitted instead of rows.
            If Not m_objRs.EOF Then
                l_strType = m_objRs.Fields("VIR_TYPE").Value.ToString()
            End If
            m_objRs.Close()
            m_objRs = Nothing
            ' The type is echoed to the caller whether or not it was found, so an unknown file
            ' yields an empty <type></type>.
            l_strWorkXml.Append("<type>")
            l_strWorkXml.Append(l_strType)
            l_strWorkXml.Append("</type>")

            ' Each branch builds a count query and a listing query with the same PAYCORRID
            ' subquery, VIR_TYPE filter and p_strSqlWhere. This keeps the total handed to
            ' GetPagination in step with the rows that get paged.
            If String.Compare(l_strType, "1") = 0 Then
                l_strSqlCount.Append(" Select count(*) AS NUMELMNT from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P,VIR ")
                l_strSqlCount.Append(" LEFT OUTER JOIN ENTITE ON VIR.VPNAME = ENTITE.VPNAME ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=1 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Type 1 selects 13 columns. Indices 0 to 9 are shared with the other types and 10
                ' to 12 are VPNAME, NOM and ACCT_TO, which the row loop reads by position.
                ' Reordering this list breaks the XML mapping. Newest transfers come first through
                ' the DESC order on IDTRSVIR.
                l_strSqlQuery.Append("Select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,ENTITE.VPNAME,ENTITE.NOM,VIR.ACCT_TO from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                l_strSqlQuery.Append(" LEFT OUTER JOIN ENTITE ON VIR.VPNAME = ENTITE.VPNAME ")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=1 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")


            ElseIf String.Compare(l_strType, "2") = 0 Then
                ' The count for types 2 to 6 uses only VIR and the PAYCORRID subquery, without the
                ' BENEF and BENEF_TMP joins the listing adds.
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=2 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Types 2, 3 and 4 select 20 columns: the 10 shared ones, then nine beneficiary
                ' fields at indices 10 to 18, then IDTRSOP at index 19.
                l_strSqlQuery.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                ' Each beneficiary field comes from BENEF_TMP when IS_PAYE_TIERS_OCC is 1, when
                ' STATUS is 8, or when STATUS falls in 2001 to 2003, 3001 to 3009, 4001 to 4003 or
                ' 10001 to 10011; otherwise it comes from BENEF. For example, STATUS 3005 reads
                ' BENEF_TMP even with the flag at 0, while STATUS 3010 with the flag at 0 reads
                ' BENEF. The same condition is repeated for all nine fields, so changing it means
                ' changing every line.
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                l_strSqlQuery.Append(" from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                ' BENEF is matched by payee name and VPNAME. BENEF_TMP is matched by payee name,
                ' by this transfer's id through IDTRSVIRPROD, and by the same tiers flag. Both are
                ' outer joins, so a transfer with no beneficiary row still appears, with empty
                ' beneficiary fields.
                l_strSqlQuery.Append(" left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                l_strSqlQuery.Append(" left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=2 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")

            ElseIf String.Compare(l_strType, "3") = 0 Then
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=3 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Identical to the type 2 query apart from the VIR_TYPE value in the WHERE clause.
                l_strSqlQuery.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                l_strSqlQuery.Append("  from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                l_strSqlQuery.Append("  left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                l_strSqlQuery.Append("  left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=3 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")

            ElseIf String.Compare(l_strType, "4") = 0 Then
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=4 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Identical to the type 2 query apart from the VIR_TYPE value in the WHERE clause.
                l_strSqlQuery.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                l_strSqlQuery.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                l_strSqlQuery.Append("  from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                l_strSqlQuery.Append("  left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                l_strSqlQuery.Append("  left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=4 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")

            ElseIf String.Compare(l_strType, "5") = 0 Then
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=5 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Types 5 and 6 take the beneficiary from VIR.BENEF_NAME and test
                ' IS_BENEF_NAME_TIERS_OCC instead of PAYE and IS_PAYE_TIERS_OCC. The BENEF_NAME
                ' value still lands at index 9, which the loop writes into <paye>.
                l_strSqlQuery.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                ' No IDTRSOP follows BENEF_RIB here, so types 5 and 6 rows have only 19 columns
                ' (indices 0 to 18).
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB")
                l_strSqlQuery.Append("  from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                ' Both joins key on BENEF_NAME, matching the column selected at index 9 for these
                ' types.
                l_strSqlQuery.Append("  left outer join BENEF on VIR.BENEF_NAME=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                l_strSqlQuery.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=5 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")


            ElseIf String.Compare(l_strType, "6") = 0 Then
                l_strSqlCount.Append(" select count(*) AS NUMELMNT from VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlCount.Append(p_strHstId)
                l_strSqlCount.Append(") P ")
                l_strSqlCount.Append(" WHERE VIR_TYPE=6 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlCount.Append(p_strSqlWhere)

                ' Identical to the type 5 query apart from the VIR_TYPE value in the WHERE clause.
                l_strSqlQuery.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                l_strSqlQuery.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB")
                l_strSqlQuery.Append("  from (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                l_strSqlQuery.Append(p_strHstId)
                l_strSqlQuery.Append(") P,VIR ")
                l_strSqlQuery.Append("  left outer join BENEF on VIR.BENEF_NAME=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                l_strSqlQuery.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                l_strSqlQuery.Append(" WHERE VIR_TYPE=6 AND VIR.IDTRSVIR=P.IDTRSVIR ")
                l_strSqlQuery.Append(p_strSqlWhere)
                l_strSqlQuery.Append(" order by VIR.IDTRSVIR DESC")

            End If
            ' The count text is non-empty only when the type is one of 1 to 6, so this test
            ' separates a known type from an empty or unrecognised one.
            If Not String.IsNullOrEmpty(l_strSqlCount.ToString) Then
                ' GetPagination receives the page inputs, the count SQL and the live command. Its
                ' returned text is placed after <type> and before the rows. It runs before the
                ' listing query and uses the same command object, which is why CommandText is set
                ' again on the next line.
                l_strWorkXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, l_strSqlCount.ToString, l_objSQLCmd, ""))
                l_objSQLCmd.CommandText = l_strSqlQuery.ToString()
                l_strSqlQuery.Remove(0, l_strSqlQuery.Length)
                m_objRs = l_objSQLCmd.Execute()

                ' When the listing returns nothing, the pagination already written is kept but no
                ' <lsthsttrs> element is produced.
                If Not m_objRs.EOF Then
                    ' Without a current page, the first p_strPageSize rows are returned.
                    ' p_strPageSize must convert with CInt whenever rows exist, or the conversion
                    ' fails into the Catch block.
                    If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                        ' Skips the rows of the earlier pages. For example, page 3 with a page
                        ' size of 20 moves past 40 rows, so GetRows reads rows 41 to 60. Page 1
                        ' moves by 0.
                        m_objRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                        If Not m_objRs.EOF Then
                            ' GetRows reads up to p_strPageSize rows, so the last page can be
                            ' shorter.
                            l_objValues = m_objRs.GetRows(CInt(p_strPageSize))
                        Else
                            ' A page past the end gives a 0 by 0 array. The loop below then runs
                            ' zero times and an empty <lsthsttrs></lsthsttrs> pair is written.
                            l_objValues = Array.CreateInstance(GetType(System.String), 0, 0)
                        End If
                    Else
                        l_objValues = m_objRs.GetRows(CInt(p_strPageSize))
                    End If
                    ' All needed data now sits in l_objValues, so the recordset is closed before
                    ' the XML is built.
                    m_objRs.Close()
                    m_objRs = Nothing

                    l_strWorkXml.Append("<lsthsttrs>")
                    ' GetLength(1) is the number of rows fetched for this page, because GetRows
                    ' puts rows in the second dimension.
                    For i = 0 To l_objValues.GetLength(1) - 1

                        l_strWorkXml.Append("<row>")
                        l_strWorkXml.Append("<idbatch>")
                        ' Values go through ToString, so a NULL column becomes empty text because
                        ' DBNull.ToString yields an empty string. Identifiers and codes are
                        ' written unescaped, while free-text fields are wrapped in CDATA.
                        l_strWorkXml.Append(l_objValues.GetValue(0, i).ToString())
                        l_strWorkXml.Append("</idbatch>")

                        l_strWorkXml.Append("<idremise>")
                        l_strWorkXml.Append(l_objValues.GetValue(1, i).ToString())
                        l_strWorkXml.Append("</idremise>")

                        l_strWorkXml.Append("<idtrsvir>")
                        l_strWorkXml.Append(l_objValues.GetValue(2, i).ToString())
                        l_strWorkXml.Append("</idtrsvir>")

                        l_strWorkXml.Append("<status>")
                        l_strWorkXml.Append(l_objValues.GetValue(3, i).ToString())
                        l_strWorkXml.Append("</status>")

                        l_strWorkXml.Append("<acct_from>")
                        l_strWorkXml.Append(l_objValues.GetValue(4, i).ToString())
                        l_strWorkXml.Append("</acct_from>")

                        l_strWorkXml.Append("<reference><![CDATA[")
                        l_strWorkXml.Append(l_objValues.GetValue(5, i).ToString())
                        l_strWorkXml.Append("]]></reference>")

                        'Operation date
                        If Me.GetThreadLocale = 1033 Then
                            l_S_Date = CDate(l_objValues.GetValue(6, i)).ToString("MM/dd/yyyy")
                        Else
                            l_S_Date = CDate(l_objValues.GetValue(6, i)).ToString("dd/MM/yyyy")
                        End If
                        l_strWorkXml.Append("<op_date>")
                        l_strWorkXml.Append(l_S_Date)
                        l_strWorkXml.Append("</op_date>")

                        l_strWorkXml.Append("<amount>")
                        ' Column 7 is converted with AmountToDbl and rounded to 3 decimals before
                        ' FormatISOAmount formats it using the currency at column 8. For example,
                        ' 12.34567 becomes 12.346. Math.Round without a mode rounds a midpoint to
                        ' the even digit, so 0.0025 becomes 0.002.
                        l_strWorkXml.Append(Me.FormatISOAmount(l_objValues.GetValue(8, i).ToString(), Math.Round(Me.AmountToDbl(l_objValues.GetValue(7, i).ToString()), 3)))
                        l_strWorkXml.Append("</amount>")

                        l_strWorkXml.Append("<currency_amount>")
                        l_strWorkXml.Append(l_objValues.GetValue(8, i).ToString())
                        l_strWorkXml.Append("</currency_amount>")


                        l_strWorkXml.Append("<paye><![CDATA[")
                        l_strWorkXml.Append(l_objValues.GetValue(9, i).ToString())
                        l_strWorkXml.Append("]]></paye>")
                        ' Positions 10 to 12 mean different things per type. For types 2 to 6 they
                        ' start the nine beneficiary fields grouped under <FormatToolTipPay>. For
                        ' type 1 they are VPNAME, NOM and ACCT_TO.
                        If String.Compare(l_strType, "1") <> 0 Then
                            l_strWorkXml.Append("<FormatToolTipPay>")
                            l_strWorkXml.Append("<benef_country><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(10, i).ToString())
                            l_strWorkXml.Append("]]></benef_country>")
                            l_strWorkXml.Append("<benef_bank_name><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(11, i).ToString())
                            l_strWorkXml.Append("]]></benef_bank_name>")
                            l_strWorkXml.Append("<benef_bank_country><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(12, i).ToString())
                            l_strWorkXml.Append("]]></benef_bank_country>")
                            l_strWorkXml.Append("<benef_bic_code><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(13, i).ToString())
                            l_strWorkXml.Append("]]></benef_bic_code>")
                            ' The RIB type is the only beneficiary field written without a CDATA
                            ' wrapper.
                            l_strWorkXml.Append("<benef_rib_type>")
                            l_strWorkXml.Append(l_objValues.GetValue(14, i).ToString())
                            l_strWorkXml.Append("</benef_rib_type>")
                            l_strWorkXml.Append("<benef_town><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(15, i).ToString())
                            l_strWorkXml.Append("]]></benef_town>")
                            l_strWorkXml.Append("<benef_bank_town><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(16, i).ToString())
                            l_strWorkXml.Append("]]></benef_bank_town>")
                            l_strWorkXml.Append("<benef_label><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(17, i).ToString())
                            l_strWorkXml.Append("]]></benef_label>")
                            l_strWorkXml.Append("<benef_rib><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(18, i).ToString())
                            l_strWorkXml.Append("]]></benef_rib>")
                            l_strWorkXml.Append("</FormatToolTipPay>")
                        Else
                            l_strWorkXml.Append("<vpname><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(10, i).ToString())
                            l_strWorkXml.Append("]]></vpname>")
                            l_strWorkXml.Append("<nom><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(11, i).ToString())
                            l_strWorkXml.Append("]]></nom>")
                            l_strWorkXml.Append("<acct_to><![CDATA[")
                            l_strWorkXml.Append(l_objValues.GetValue(12, i).ToString())
                            l_strWorkXml.Append("]]></acct_to>")
                        End If
                        ' Index 19 exists only in the type 2, 3 and 4 queries. Types 1, 5 and 6
                        ' would go out of range here, so the element is added for those three
                        ' types alone.
                        If String.Compare(l_strType, "2") = 0 OrElse String.Compare(l_strType, "3") = 0 OrElse String.Compare(l_strType, "4") = 0 Then
                            l_strWorkXml.Append("<idtrsop>")
                            l_strWorkXml.Append(l_objValues.GetValue(19, i).ToString())
                            l_strWorkXml.Append("</idtrsop>")
                        End If
                        l_strWorkXml.Append("</row>")
                    Next

                    l_strWorkXml.Append("</lsthsttrs>")
                Else
                    ' Reached when the listing returned no rows; the recordset reference is
                    ' dropped here.
                    m_objRs = Nothing
                End If
            Else
                ' Fallback for an empty or unrecognised type. It writes one empty page with a page
                ' size of 20 and a count of 0 without querying, and no <lsthsttrs> element follows
                ' it.
                l_strWorkXml.Append("<pagination>")
                l_strWorkXml.Append("<pagesize>20</pagesize>")
                l_strWorkXml.Append("<numelmt>0</numelmt>")
                l_strWorkXml.Append("<maxpages>1</maxpages>")
                l_strWorkXml.Append("<currentpage>1</currentpage>")
                l_strWorkXml.Append("</pagination>")
            End If

            l_objSQLCmd = Nothing

            ' Rollback ends the transaction opened before the security check. The method writes
            ' nothing, so this leaves the data as it was.
            l_objSQLConn.RollbackTrans()
            l_objSQLConn.Close()
            l_objSQLConn = Nothing

            ' The result is assigned only after the rollback and close succeed, so any path that
            ' reaches the Catch block leaves it at the empty string set on entry.
            l_strResult = l_strWorkXml.ToString

        Catch ex As Exception
            ' FreeDbContext gets the recordset, command and connection as they stand when the
            ' error occurred, plus the transaction level. That level is 0 if BeginTrans was never
            ' reached.
            l_strWorkXml = Nothing
            Call Me.FreeDbContext(m_objRs, l_objSQLCmd, l_objSQLConn, l_lngTransaction)
            ' WriteStackTrace works as a one-shot flag. The first failure sets it and adds the
            ' stack trace inside an XML comment marker, while later failures send only the
            ' message. Every error is prefixed with code [26008].
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Call Me.RaiseComException("[26008]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call Me.RaiseComException("[26008]" & ex.Message)
            End If
        Finally
            ' Runs on both the success and error paths and releases the two SQL builders.
            ' l_strWorkXml is only released in the Catch block.
            l_strSqlCount = Nothing
            l_strSqlQuery = Nothing
        End Try
        ' Holds the XML built above on success. It stays empty if execution reaches this point
        ' after the Catch block.
        Return l_strResult
    End Function

#End Region

End Class
