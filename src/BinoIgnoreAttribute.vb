''' <summary>
''' A marker attribute with no members and no data of its own.
''' </summary>
Public Class BinoIgnoreAttribute
    Inherits Attribute
End Class
