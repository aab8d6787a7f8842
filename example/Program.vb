' Serializes an Order to bytes, prints them as hex, then reads them back twice: once into a typed
' Order and once untyped. In the untyped read, nested values come back as generic containers:
' Items as a List(Of Object) and Prices as a BObject.
Imports Bino

Public Class Order
    Public Property Customer As String
    Public Property Quantity As Integer
    Public Property Items As New List(Of String)
    Public Property Prices As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Marked BinoIgnore, so the typed read keeps this initializer value rather than the Note set
    ''' in Main, and the untyped result has no Note key.
    ''' </summary>
    <BinoIgnore>
    Public Property Note As String = "not serialized"
End Class

Module Program
    Sub Main()
        Dim order As New Order With {.Customer = "Ada", .Quantity = 3, .Note = "kept in memory only"}
        order.Items.AddRange({"pen", "ink"})
        order.Prices("pen") = 120
        order.Prices("ink") = 45

        Dim bytes As Byte() = Serializer.SerializeObject(order)
        Console.WriteLine($"{bytes.Length} bytes: {BitConverter.ToString(bytes)}")

        Dim typed As Order = Serializer.DeserializeObject(Of Order)(bytes)
        Console.WriteLine($"Typed:   {typed.Customer} x{typed.Quantity}, items [{String.Join(", ", typed.Items)}], " &
                          $"prices [{String.Join(", ", typed.Prices.Select(Function(p) $"{p.Key}={p.Value}"))}], note '{typed.Note}'")

        ' The untyped overload returns Object, so the result must be cast to BObject before it can
        ' be indexed by property name.
        Dim untyped = CType(Serializer.DeserializeObject(bytes), BObject)
        Dim items = CType(untyped("Items"), List(Of Object))
        Dim prices = CType(untyped("Prices"), BObject)
        Console.WriteLine($"Untyped: {untyped("Customer")} x{untyped("Quantity")}, items [{String.Join(", ", items)}] as {items.GetType().Name}, " &
                          $"pen={prices("pen")} ink={prices("ink")} as {prices.GetType().Name}, Note key present: {untyped.ContainsKey("Note")}")
    End Sub
End Module
