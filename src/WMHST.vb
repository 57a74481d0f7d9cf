Option Strict Off
Option Explicit On
Imports System.Resources
Imports VB = Microsoft.VisualBasic


''' <summary>
''' Exposes history queries over sessions, files, remittances, batches, series and transactions,
''' plus retry and trace calls, to COM through _WMHST under ProgId WEBMONITOR.WMHST. Every public
''' function except HstSignByUsr first passes its string arguments through CtrlParam with a regular
''' expression. It then forwards them unchanged and in the same order to the matching Impl method of
''' ImplWMHST and returns that result. Integer arguments such as filter and model ids reach the base
''' with no pattern check. The write-only properties at the end place session, database and
''' privilege settings into inherited members.
''' </summary>
<System.Runtime.InteropServices.Guid("0F9F9417-EE64-481e-B47C-0F5F603F2C77")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("WEBMONITOR.WMHST")>
Public Class WMHST
	Inherits ImplWMHST
	Implements _WMHST
	Public Function LstSession(p_strContratSens As String, p_strFieldId As String, p_strOrderBy As String) As String Implements _WMHST.LstSession
		CtrlParam(p_strContratSens, "^[0]$|^[1]$", "")					'1) 0 = incoming, 1 = outgoing
		CtrlParam(p_strFieldId, "^[\d]+$|^$", "")									  'Id field if sort
		CtrlParam(p_strOrderBy, "^desc$|^asc$|^$", "")							'Direction of field sort

		LstSession = MyBase.ImplLstSession(p_strContratSens, p_strFieldId, p_strOrderBy)
	End Function

	Public Function RetryRecv(p_strNbRef As String) As Integer Implements _WMHST.RetryRecv
		' The brackets form one character class, so the pattern admits any non-empty run of µ,
		' comma, R, E, F, underscore, equals sign and digits, such as REF_=12 or µ,µ,3. The
		' literal text REF_ is not required, only its characters.
		CtrlParam(p_strNbRef, "^[µ,REF_,=,\d]+$", "")
		RetryRecv = ImplRetryRecv(p_strNbRef)
	End Function
	Public Function RetrySend(p_strNbRef As String) As Integer Implements _WMHST.RetrySend
		' Same character-class check as RetryRecv, so both retries accept identical references.
		CtrlParam(p_strNbRef, "^[µ,REF_,=,\d]+$", "")
		RetrySend = ImplRetrySend(p_strNbRef)
	End Function

	''' <summary>
	''' All seven string arguments are checked first, in the order listed. p_iFilterId and
	''' p_iModelId are Integers and go to ImplLstFile with no pattern check.
	''' </summary>
	Public Function LstFile(
			p_strSqlWhere As String,
			p_strCurrentPage As String,
			p_strPageSize As String,
			p_strContratSens As String,
			p_strContratMode As String,
			p_strFieldId As String,
			p_strOrderBy As String,
			p_iFilterId As Integer,
			p_iModelId As Integer
		) As String Implements _WMHST.LstFile
		' A missing filter checks as empty text, yet Nothing itself is forwarded to ImplLstFile.
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")  'Where sql text
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")				'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")				'Nbre of elt./page
		CtrlParam(p_strContratSens, "^[0]$|^[1]$", "")					'1) 0 = incoming, 1 = outgoing
		' Like ContratSens, ContratMode accepts exactly one character, 0 or 1.
		CtrlParam(p_strContratMode, "^[0]$|^[1]$", "")					'1) 0 = file, 1 = trs
		CtrlParam(p_strFieldId, "^[\d]+$|^$", "")									  'Id field if sort
		' Field id and direction are checked independently, so a sort field may be given with an
		' empty direction, or a direction with no field.
		CtrlParam(p_strOrderBy, "^desc$|^asc$|^$", "")							'Direction of field sort

		LstFile = MyBase.ImplLstFile(p_strSqlWhere, p_strCurrentPage, p_strPageSize, p_strContratSens, p_strContratMode, p_strFieldId, p_strOrderBy, p_iFilterId, p_iModelId)
	End Function

	Public Function HstCom(p_strHstId As String) As String Implements _WMHST.HstCom
		CtrlParam(p_strHstId, "^[\d]+$", "")											 	'1) Id history

		HstCom = MyBase.ImplHstCom(p_strHstId)
	End Function

	Public Function HstSign(p_strHstId As String) As String Implements _WMHST.HstSign
		CtrlParam(p_strHstId, "^[\d]+$", "")											 	'1) Id history

		HstSign = MyBase.ImplHstSign(p_strHstId)
	End Function

	Public Function PayLstHstRm(p_strHstId As String, p_strSqlWhere As String, p_strCurrentPage As String, p_strPageSize As String) As String Implements _WMHST.PayLstHstRm
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")  'Where sql text
		CtrlParam(p_strHstId, "^[\d]+$", "")													'Id history
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")												'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")												'Nbre of elt./page

		' Arguments go in the order history id, where, page, size. PayBatchHstList instead takes
		' page first and the filter last, so keep positions aligned with each base signature when
		' editing.
		Return Me.ImplPayLstHstRm(p_strHstId,p_strSqlWhere, p_strCurrentPage, p_strPageSize)
	End Function

	Public Function PayHstRmStatusList(p_strHstId As String, p_strIdRemise As String) As String Implements _WMHST.PayHstRmStatusList
		CtrlParam(p_strHstId, "^[\d]+$", "")                      'Id history
		CtrlParam(p_strIdRemise, "^[\d]+$", "")										'Id remise
		PayHstRmStatusList = MyBase.ImplPayHstRmStatusList(p_strHstId,p_strIdRemise)
	End Function

	Public Function PayLstHstTrs(p_strHstId As String, p_strSqlWhere As String, p_strCurrentPage As String, p_strPageSize As String) As String Implements _WMHST.PayLstHstTrs
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")  'Where sql text
		CtrlParam(p_strHstId, "^[\d]+$", "")													'Id history
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")												'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")												'Nbre of elt./page

		PayLstHstTrs = MyBase.ImplPayLstHstTrs(p_strHstId, p_strSqlWhere, p_strCurrentPage, p_strPageSize)
	End Function

	Public Function PayResumeHstBatch(p_strIdBatch As String,p_strHstId As String) As String Implements _WMHST.PayResumeHstBatch
		CtrlParam(p_strIdBatch, "^[\d]+$", "")                    'Id batch
		CtrlParam(p_strHstId, "^[\d]+$", "")                      'Id history
		PayResumeHstBatch = MyBase.ImplPayResumeHstBatch(p_strIdBatch,p_strHstId)
	End Function

	Public Function PayResumeHstRm(p_strIdRemise As String, p_strHstId As String) As String Implements _WMHST.PayResumeHstRm
		CtrlParam(p_strIdRemise, "^[\d]+$", "")                      'Id remise
		CtrlParam(p_strHstId, "^[\d]+$", "")                      'Id history
		PayResumeHstRm = MyBase.ImplPayResumeHstRm(p_strIdRemise,p_strHstId)
	End Function
	Public Function PayHstTrsStatusList(p_strIdTrs As String, p_strHstId As String) As String Implements _WMHST.PayHstTrsStatusList
		CtrlParam(p_strIdTrs, "^[\d]+$", "")										                        'Id tx
		CtrlParam(p_strHstId, "^[\d]+$", "")             													'Id history

		PayHstTrsStatusList = MyBase.ImplPayHstTrsStatusList(p_strIdTrs, p_strHstId)
	End Function

	''' <summary>
	''' The parameter order is page, size, history id, where, unlike the other paged lists. The
	''' filter is checked first but still passed last.
	''' </summary>
	Public Function PayBatchHstList(p_strCurrentPage As String, p_strPageSize As String, p_strHstId As String, p_strWhere As String) As String Implements _WMHST.PayBatchHstList
		CtrlParam(IIf(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "")					'Restriction clause (By instance for optimisation purpose)
		CtrlParam(p_strHstId, "^[\d]+$", "")														'Id history
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
		CtrlParam(p_strPageSize, "^[\d]+$", "")
		PayBatchHstList = MyBase.ImplPayBatchHstList(p_strCurrentPage, p_strPageSize, p_strHstId, p_strWhere)
	End Function

	Public Function PayBatchHstViewList(p_strIdBatch As String, p_strHstId As String) As String Implements _WMHST.PayBatchHstViewList
		CtrlParam(p_strIdBatch, "^[\d]+$", "")												'Id batch
		CtrlParam(p_strHstId, "^[\d]+$", "")													'Id history

		PayBatchHstViewList = MyBase.ImplPayBatchHstViewList(p_strIdBatch, p_strHstId)
	End Function

	''' <summary>
	''' p_iFilterId is an Integer and reaches ImplHstTransfert without a pattern check.
	''' </summary>
	Public Function HstTransfert(p_strWhere As String, p_strCurrentPage As String, p_strPageSize As String, p_strFieldId As String, p_strOrderBy As String, p_iFilterId As Integer) As String Implements _WMHST.HstTransfert
		CtrlParam(IIf(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "")
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")												'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")																'Nbre of elt./page
		CtrlParam(p_strFieldId, "^[\d]+$|^$", "")															'Id field if sort
		CtrlParam(p_strOrderBy, "^desc$|^asc$|^$", "")												'Direction of field sort
		Return MyBase.ImplHstTransfert(p_strWhere, p_strCurrentPage, p_strPageSize, p_strFieldId, p_strOrderBy, p_iFilterId)
	End Function
	Public Function PayEditHstSeries(p_strIdSerie As String, p_strIdBatch As String, p_strCurrentPage As String, p_strPageSize As String, p_strHstId As String) As String Implements _WMHST.PayEditHstSeries
		CtrlParam(p_strIdSerie, "^[\d]+$", "")												    'Id Serie
		CtrlParam(p_strIdBatch, "^[\d]+$", "")												    'Id Batch
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")												'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")										     		'Nbre of elt./page
		CtrlParam(p_strHstId, "^[\d]+$", "")		          									'Id history
		Return Me.ImplPayEditHstSeries(p_strIdSerie,p_strIdBatch,p_strCurrentPage,p_strPageSize,p_strHstId)
	End Function
	Public Function ConvertDateToJulian(p_oDate As String) As Integer Implements _WMHST.ConvertDateToJulian
		' The pattern admits any mix of slashes, commas and digits, so 311224 and 31/12/24 both
		' pass, and so does ///. No day-month-year structure is enforced here.
		CtrlParam(p_oDate, "^[\/,\d]+$", "")									    'Date  ddMMyy
		Return MyBase.ImplConvertDateToJulian(p_oDate)
	End Function

	Public Function HstSignByUsr(p_strDateTime As String) As String Implements _WMHST.HstSignByUsr
		' p_strDateTime is forwarded without a CtrlParam call, unlike every other string argument
		' in this class.
		HstSignByUsr = MyBase.ImplHstSignByUsr(p_strDateTime)
	End Function

	Public Function HstMobileStatus(p_strHstSignId As String,p_strHstComId As String) As String Implements _WMHST.HstMobileStatus
		' Both ids may be empty. Only the com id also admits -1, which the digit-only pattern
		' would reject because it allows no sign.
		CtrlParam(p_strHstSignId, "^[\d]+$|^$", "")											'Id history sign
		CtrlParam(p_strHstComId, "^[\d]+$|^$|^-1$", "")												'Id history com
		HstMobileStatus = MyBase.ImplHstMobileStatus(p_strHstSignId,p_strHstComId)
	End Function

	Public Function ExistPayBatch(p_strIdFic As String) As Boolean Implements _WMHST.ExistPayBatch
		CtrlParam(p_strIdFic, "^[\d]+$", "")											  'Id fic
		Return MyBase.ImplExistPayBatch(p_strIdFic)
	End Function

  Public Function SendTrace(p_strHstId As String) As String Implements _WMHST.SendTrace
    ' A non-empty numeric history id is required; unlike HstMobileStatus, empty text and -1 are
    ' refused.
    CtrlParam(p_strHstId, "^[\d]+$", "")  '1) Id history
    Return MyBase.ImplSendTrace(p_strHstId)
  End Function

  ''' <summary>
  ''' Eight write-only setters follow. Each only copies its value into the inherited member of
  ''' similar name, so nothing can be read back and nothing is validated here.
  ''' </summary>
  Public WriteOnly Property EntityName() As String Implements _WMHST.EntityName
		Set(value As String)
			MyBase.Entity_Name = value
		End Set
	End Property

	Public WriteOnly Property UserName() As String Implements _WMHST.UserName
		Set(value As String)
			MyBase.User_Name = value
		End Set
	End Property

	Public WriteOnly Property ServiceName() As String Implements _WMHST.ServiceName
		Set(value As String)
			MyBase.Service_Name = value
		End Set
	End Property

	Public WriteOnly Property DsnFi() As String Implements _WMHST.DsnFi
		Set(value As String)
			MyBase.Dsn_Fi = value
		End Set
	End Property

	Public WriteOnly Property DsnFiType() As Short Implements _WMHST.DsnFiType
		Set(value As Short)
			MyBase.Dsn_FiType = value
		End Set
	End Property

	Public WriteOnly Property DbTO() As Integer Implements _WMHST.DbTO
		Set(value As Integer)
			MyBase.Db_To = value
		End Set
	End Property

	Public WriteOnly Property DbSessionInstructions() As String Implements _WMHST.DbSessionInstructions
		Set(value As String)
			MyBase.DbSession_Instructions = value
		End Set
	End Property

	Public WriteOnly Property AdministratingPrivilege() As Boolean Implements _WMHST.AdministratingPrivilege
		Set(value As Boolean)
			MyBase.Administrating_Privilege = value
		End Set
	End Property

End Class
