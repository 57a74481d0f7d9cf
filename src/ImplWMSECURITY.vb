Imports System.Text

Imports ADODB

Public Class ImplWMSECURITY
    Inherits BASE

    Public Function ImplLstContractAccess(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strVisitPage As String) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ImplSetContractAccess(ByVal p_strVuName As String, ByVal p_objValues As REQUESTDATA)
        Throw New NotImplementedException()
    End Sub

    Public Function ImplLstContractEbicsT(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strSqlWhere As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ImplGenEbicsInitLetter(ByVal p_strVpName As String, ByVal p_strAlias As String, ByVal p_strRptFile As String)
        Throw New NotImplementedException()
    End Sub

    Public Function ImplLstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ImplInitCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub ImplResetCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub ImplGenNewCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        Throw New NotImplementedException()
    End Sub

    Public Function ImplLstContractAccessAFrd(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strVisitPage As String) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ImplSetContractAccessAFrd(ByVal p_strVuName As String, ByVal p_objValues As REQUESTDATA)
        Throw New NotImplementedException()
    End Sub

End Class
