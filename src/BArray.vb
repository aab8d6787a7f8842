''' <summary>
''' An ArrayList under its own type name, with no added members.
''' </summary>
Public Class BArray
    Inherits ArrayList
End Class
