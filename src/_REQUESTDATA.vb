Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' COM clients see only these three members; Item is not here, so through COM they fill the data
''' with Add and cannot overwrite a key.
''' </summary>
<Guid("1DFB66CB-14E2-49ac-BF73-662408AD75FA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _REQUESTDATA
    <DispId(1)> Sub Add(ByVal p_Key As Object, ByVal p_Value As Object)
    <DispId(3)> ReadOnly Property Keys() As Object
    <DispId(4)> Function ContainsKey(ByVal p_Key As Object) As Boolean
End Interface
