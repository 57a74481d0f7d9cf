Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' IDispatch-only, so COM clients bind late to these DispIds; the factories use 1 to 6 and the
''' settings 100 to 120.
''' </summary>
<Guid("011AAA85-EBD1-4710-B0C7-CD75FED13DF7"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _WEBMONITOR
    ''' <summary>
    ''' Returns Object; each factory hands back one helper per WEBMONITOR instance, created on the
    ''' first call.
    ''' </summary>
    <DispId(1)> Function FILTER() As Object
    <DispId(2)> Function HST() As Object
    <DispId(3)> Function SECURITY() As Object
    <DispId(4)> Function REPORT() As Object
    <DispId(5)> Function MOBBANK() As Object
    <DispId(6)> Function BANKFEES() As Object

    ''' <summary>
    ''' Set these before the first call to any factory that uses them, since the values are copied
    ''' only when the helper is created.
    ''' </summary>
    <DispId(100)> Property EntityName() As String
    <DispId(101)> Property UserName() As String
    <DispId(102)> Property FunctionName() As String
    <DispId(103)> Property DsnFi() As String
    <DispId(104)> Property DsnFiType() As Int16
    ''' <summary>
    ''' FullUserName, FullEntityName, CPType and CPName round-trip only; no factory copies them.
    ''' </summary>
    <DispId(105)> Property FullUserName() As String
    <DispId(106)> Property ServiceName() As String
    <DispId(107)> Property AdministratingPrivilege() As Boolean
    <DispId(108)> Property InstallPath() As String
    <DispId(109)> Property Dsn() As String
    <DispId(110)> Property DbTO() As Integer
    <DispId(111)> Property CPType() As Int16
    <DispId(112)> Property FullEntityName() As String
    <DispId(113)> Property CPName() As String
    <DispId(114)> Property DbSessionInstructions() As String
    <DispId(115)> Property ValidatingPrivilege() As Boolean
    <DispId(116)> Property ReadingPrivilege() As Boolean
    <DispId(117)> Property WrittingPrivilege() As Boolean
    <DispId(118)> Property DuplicataName() As String
    <DispId(119)> Property ComputerName() As String
    <DispId(120)> Property Language() As String
End Interface
