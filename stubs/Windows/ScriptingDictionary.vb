' Stands in for the COM class "Scripting.Dictionary" (CreateObject finds this class by its
' ProgId): a keyed collection with the Scripting.Dictionary members.

Namespace WindowsHosts

    <ProgId("Scripting.Dictionary")>
    Public Class ScriptingDictionary
        Private ReadOnly _items As New Dictionary(Of Object, Object)()

        ''' <summary>Throws when the key is already there, as Scripting.Dictionary does.</summary>
        Public Sub Add(ByVal key As Object, ByVal item As Object)
            _items.Add(key, item)
        End Sub

        Public Function Exists(ByVal key As Object) As Boolean
            Return _items.ContainsKey(key)
        End Function

        ''' <summary>Reading a missing key adds it with an empty item, as Scripting.Dictionary does.</summary>
        Default Public Property Item(ByVal key As Object) As Object
            Get
                If Not _items.ContainsKey(key) Then _items(key) = Nothing
                Return _items(key)
            End Get
            Set(ByVal value As Object)
                _items(key) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Keys() As Object()
            Return _items.Keys.ToArray()
        End Function

        Public Function Items() As Object()
            Return _items.Values.ToArray()
        End Function

        Public Sub Remove(ByVal key As Object)
            If Not _items.Remove(key) Then Throw New COMException("Element not found", &H800A802B)
        End Sub

        Public Sub RemoveAll()
            _items.Clear()
        End Sub
    End Class

End Namespace
