Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("B9962B7B-B74C-40ed-BC9E-CD2C9DA12C12"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.REQUESTDATA")> Public Class REQUESTDATA
    Implements _REQUESTDATA

    ''' <summary>
    ''' Hashtable throws ArgumentNullException for a Nothing key in Add, ContainsKey and the indexer
    ''' alike.
    ''' </summary>
    Private m_hashTable As New Hashtable

    Public Sub Add(ByVal p_Key As Object, ByVal p_Value As Object) Implements _REQUESTDATA.Add
        ' Duplicate keys are skipped silently, so Add("a", 1) then Add("a", 2) keeps 1; only the
        ' Item setter replaces an existing value.
        If Not m_hashTable.ContainsKey(p_Key) Then
            m_hashTable.Add(p_Key, p_Value)
        End If
    End Sub

    ''' <summary>
    ''' Not declared in _REQUESTDATA, so with ClassInterfaceType.None COM clients cannot call it; a
    ''' missing key reads as Nothing.
    ''' </summary>
    Public Property Item(ByVal p_Key As Object) As Object
        Get
            Item = m_hashTable.Item(p_Key)
        End Get
        Set(ByVal Value As Object)
            m_hashTable.Item(p_Key) = Value
        End Set
    End Property

    Public ReadOnly Property Keys() As Object Implements _REQUESTDATA.Keys
        Get
            Keys = m_hashTable.Keys
        End Get
    End Property

    Public Function ContainsKey(ByVal p_Key As Object) As Boolean Implements _REQUESTDATA.ContainsKey
        ContainsKey = m_hashTable.ContainsKey(p_Key)
    End Function


End Class
