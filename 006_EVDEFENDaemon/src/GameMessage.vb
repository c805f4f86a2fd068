' Wraps a Hashtable with stricter rules for the messages that clients and daemons pass. Reading or
' writing an item throws TGException unless the key is already present, Add throws if it is
' present, and Remove throws if it is missing. New keys therefore enter only through Add, and
' Contains is the way to test a key before calling the others.
Imports System.Collections
Imports EVDEFEN.Base

<Description(1, "The GameMessage object is used by the game clients and daemons to pass messages.")> _
Public Class GameMessage

    Private InternalHashTable As New Hashtable

    Public Sub New()
    End Sub

    'begin snippet GameMessage.vb-DynamicProperties
    Default Public Property Item(ByVal key As Object) As Object
        Get
            If Not InternalHashTable.Contains(key) Then Throw New TGException("GameMessage.vb: Item(): 100: the supplied key (" & key & ") is not in the list")
            Return InternalHashTable(key)
        End Get
        Set(ByVal Value As Object)
            ' The setter only replaces existing values; unlike a plain Hashtable indexer, it never
            ' creates a key.
            If Not InternalHashTable.Contains(key) Then Throw New TGException("GameMessage.vb: Item(): 101: the supplied key (" & key & ") is not in the list")
            InternalHashTable(key) = Value
        End Set
    End Property

    Public Sub Add(ByVal key As Object, ByVal value As Object)
        If Contains(key) Then Throw New TGException("GameMessage.vb: Add(): 98: Key " & key & " is already present in this hashInternalHashTable.")
        InternalHashTable.Add(key, value)
    End Sub

    Public Sub Remove(ByVal key As Object)
        If Not Contains(key) Then Throw New TGException("GameMessage.vb: Remove(): 99")
        InternalHashTable.Remove(key)
    End Sub

    Public Function Contains(ByVal key As Object) As Boolean
        Return InternalHashTable.Contains(key)
    End Function
    'end snippet

End Class
