''' <summary>
''' A Hashtable whose indexer adds missing keys and replaces existing ones. Reading a missing
''' key returns Nothing, and a Nothing key throws.
''' </summary>
Public Class BObject
    Inherits Hashtable

    Default Public Overrides Property Item(key As Object) As Object
        Get
            Return MyBase.Item(key)
        End Get
        Set(value As Object)
            If Me.ContainsKey(key) Then
                MyBase.Item(key) = value
            Else
                Me.Add(key, value)
            End If
        End Set
    End Property

End Class
