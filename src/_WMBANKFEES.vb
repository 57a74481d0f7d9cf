Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Dispatch interface of WMBANKFEES, whose instance WEBMONITOR.BANKFEES creates and returns.
''' </summary>
<Guid("9C99CB9B-458D-417F-980F-18124039ADB1"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _WMBANKFEES
    <DispId(1)> Function LstStmt(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    ''' <summary>
    ''' Same signature as WMMOBBANK.ImportFile.
    ''' </summary>
    <DispId(2)> Sub ImportFile(ByVal p_strFilePath As String, ByVal p_strVxName As String, ByVal p_strVcName As String, ByVal p_strPtc As String)
    <DispId(3)> Function LstSrvcFact(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    ''' <summary>
    ''' TypeFees and TypeFeesCpte take only a where string, with no paging.
    ''' </summary>
    <DispId(4)> Function TypeFees(ByVal p_strSqlWhere As String) As String
    <DispId(5)> Function TypeFeesCpte(ByVal p_strSqlWhere As String) As String


    ''' <summary>
    ''' Write-only, matching the four settings WEBMONITOR.BANKFEES copies in; callers cannot read
    ''' them back.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DsnFiType() As Int16


End Interface
