Option Strict Off
Option Explicit On

Imports System.Resources
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Exposes bank-fee statement and service listings, fee-type lookups and a file import to COM
''' clients under the ProgId WEBMONITOR.BANKFEES. Because of ClassInterfaceType.None no class
''' interface is generated, so clients reach these members only through _WMBANKFEES. Each method
''' first passes its string arguments to CtrlParam with a regular expression, then hands the same
''' arguments to the inherited Impl method and returns its result. The write-only properties store
''' connection and caller context in inherited members, and clients cannot read them back.
''' </summary>
<System.Runtime.InteropServices.Guid("C305CEDF-6A72-4009-B45D-7700C73AC2E0")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("WEBMONITOR.BANKFEES")>
Public Class WMBANKFEES
	Inherits ImplWMBANKFEES
	Implements _WMBANKFEES

	Public Function LstStmt(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMBANKFEES.LstStmt
		' Nothing is mapped to "" only for the check, so an absent filter is allowed, but the
		' original Nothing is still what reaches ImplLstStmt. The pattern accepts empty text or
		' any text without a semicolon.
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "") 'Where sql text
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")				'Id of current page
		' The current page may be empty, but the page size must hold at least one digit.
		CtrlParam(p_strPageSize, "^[\d]+$", "")				'Nbre of elt./page
		LstStmt = Me.ImplLstStmt(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
	End Function

	Public Function LstSrvcFact(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMBANKFEES.LstSrvcFact
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "") 'Where sql text
		CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")				'Id of current page
		CtrlParam(p_strPageSize, "^[\d]+$", "")				'Nbre of elt./page
		LstSrvcFact = Me.ImplLstSrvcFact(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
	End Function

	Public Function TypeFees(ByVal p_strSqlWhere As String) As String Implements _WMBANKFEES.TypeFees
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "") 'Where sql text
		Return MyBase.ImplTypeFees(p_strSqlWhere)
	End Function

	Public Function TypeFeesCpte(ByVal p_strSqlWhere As String) As String Implements _WMBANKFEES.TypeFeesCpte
		CtrlParam(IIf(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "") 'Where sql text
		Return MyBase.ImplTypeFeesCpte(p_strSqlWhere)
	End Function

	Public Sub ImportFile(ByVal p_strFilePath As String,
												ByVal p_strVxName As String,
												ByVal p_strVcName As String,
												ByVal p_strPtc As String) Implements _WMBANKFEES.ImportFile
		' Accepts a drive path such as C:\in\fees.txt or a UNC path \\host\share\..., then folders
		' of word characters and spaces. The last component must start with a word character and
		' have at least two characters, so C:\a is rejected.
		CtrlParam(p_strFilePath, "^(?:[a-zA-Z]\:|\\\\[\w\. ]+\\[\w .$]+)\\(?:[\w ]+\\)*\w([\w .])+$", "")	'File path  
		' Both names take one to eight word characters; p_strPtc takes up to twenty.
		CtrlParam(p_strVxName, "^[\w]{1,8}$", "")
		CtrlParam(p_strVcName, "^[\w]{1,8}$", "")
		CtrlParam(p_strPtc, "^[\w]{1,20}$", "")

		ImplImportFile(p_strFilePath, p_strVxName, p_strVcName, p_strPtc)
	End Sub

	Public WriteOnly Property EntityName() As String Implements _WMBANKFEES.EntityName
		Set(ByVal value As String)
			MyBase.Entity_Name = value
		End Set
	End Property

	Public WriteOnly Property UserName() As String Implements _WMBANKFEES.UserName
		Set(ByVal value As String)
			MyBase.User_Name = value
		End Set
	End Property

	Public WriteOnly Property DsnFi() As String Implements _WMBANKFEES.DsnFi
		Set(ByVal value As String)
			MyBase.Dsn_Fi = value
		End Set
	End Property

	Public WriteOnly Property DsnFiType() As Short Implements _WMBANKFEES.DsnFiType
		Set(ByVal value As Short)
			MyBase.Dsn_FiType = value
		End Set
	End Property

End Class
