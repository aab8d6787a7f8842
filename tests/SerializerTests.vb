' Round-trip tests for the Serializer. They cover scalars, enums, Nothing and DBNull, and untyped
' reads, which turn classes and collections into BObject, List(Of Object), Object() and DataTable.
' They also cover typed reads into a class, anonymous-type reads, and malformed input that must
' raise InvalidDataException. NewSample builds one Sample whose expected values are checked by
' several tests.
Imports System.Data
Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class SerializerTests
    Public Enum Level As Byte
        Low = 1
        High = 2
    End Enum

    Public Enum Big As Long
        Huge = 5000000000
        Below = -1
    End Enum

    Public Class Child
        Public Property Name As String
    End Class

    Public Class Sample
        Public Property Text As String
        Public Property Count As Integer
        Public Property Letter As Char
        Public Property Rank As Level
        Public Property Child As Child
        Public Property Tags As List(Of String)
        Public Property Numbers As Integer()
        Public Property Scores As Dictionary(Of String, Integer)
        ''' <summary>
        ''' BinoIgnore keeps this property out of the output, so a typed read leaves the constructor
        ''' value in place.
        ''' </summary>
        <Bino.BinoIgnore>
        Public Property Hidden As String = "from constructor"
        ''' <summary>
        ''' Read-only, so it has no setter and the untyped test expects no key for it.
        ''' </summary>
        Public ReadOnly Property Computed As String
            Get
                Return "not written"
            End Get
        End Property
    End Class

    Private Shared Function NewSample() As Sample
        Return New Sample With {.Text = "héllo", .Count = -7, .Letter = "z"c, .Rank = Level.High,
            .Child = New Child With {.Name = "kid"}, .Tags = New List(Of String) From {"a", "b"},
            .Numbers = {3, 4}, .Scores = New Dictionary(Of String, Integer) From {{"x", 1}}, .Hidden = "changed"}
    End Function

    Private Shared Function RoundTrip(ByVal value As Object) As Object
        Return Serializer.DeserializeObject(Serializer.SerializeObject(value))
    End Function

    <Fact>
    Public Sub ScalarsRoundTrip()
        Dim moment As New Date(2024, 5, 6, 7, 8, 9)
        Dim values As Object() = {True, CByte(200), CSByte(-128), CSByte(127), CShort(-5), CUShort(60000), -300, UInteger.MaxValue,
            Long.MinValue, ULong.MaxValue, 1.5F, 2.25, 3.5D, moment, "héllo", "z"c, Color.FromArgb(1, 2, 3, 4)}
        For Each v In values
            Assert.Equal(v, RoundTrip(v))
        Next
        Assert.Null(RoundTrip(Nothing))
        ' DBNull has no payload of its own and comes back as Nothing, like a plain Nothing.
        Assert.Null(RoundTrip(DBNull.Value))
        ' An enum comes back as its number, not as a Level, because the bytes carry no enum type.
        Assert.Equal(2, RoundTrip(Level.High))
        ' A Char or an eight-byte enum must leave the values after it aligned.
        Assert.Equal(New Object() {"q"c, 5000000000L, -1L, "after"}, RoundTrip(New Object() {"q"c, Big.Huge, Big.Below, "after"}))

        Using buf As New ByteArray()
            buf.WriteInt(-7)
            ' Writing leaves Position after the value, so it is reset to 0 before reading.
            buf.Position = 0
            Assert.Equal(-7, buf.ReadInt())
        End Using
    End Sub

    <Fact>
    Public Sub UntypedReadGivesGenericContainers()
        Dim table As New DataTable()
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("name")
        table.Rows.Add(1, "one")
        ' A DBNull cell checks that the table still round-trips with an empty value in a row.
        table.Rows.Add(2, DBNull.Value)
        Dim list As New BArray From {1, "two"}
        Dim bag As New BObject()
        bag("k") = "v"

        ' The untyped read of an Object() gives an Object() again, with each element in its own
        ' decoded form.
        Dim back = CType(RoundTrip(New Object() {NewSample(), table, list, bag}), Object())

        Dim obj = CType(back(0), BObject)
        ' Sample has ten properties. Hidden is ignored and Computed is read-only, which leaves 8
        ' keys.
        Assert.Equal(8, obj.Count)
        Assert.False(obj.ContainsKey("Hidden"))
        Assert.False(obj.ContainsKey("Computed"))
        Assert.Equal(Of Object)("héllo", obj("Text"))
        Assert.Equal("z"c, obj("Letter"))
        Assert.Equal(2, obj("Rank"))
        Assert.Equal(Of Object)("kid", CType(obj("Child"), BObject)("Name"))
        ' An untyped read loses element types: List(Of String) becomes List(Of Object), Integer()
        ' becomes Object(), and the Dictionary and nested Child become BObject.
        Assert.Equal(New List(Of Object) From {"a", "b"}, obj("Tags"))
        Assert.Equal(New Object() {3, 4}, obj("Numbers"))
        Assert.Equal(1, CType(obj("Scores"), BObject)("x"))

        ' A DataTable comes back as a DataTable, keeping its column names and both rows.
        Dim tbl = CType(back(1), DataTable)
        Assert.Equal("name", tbl.Columns(1).ColumnName)
        Assert.Equal(Of Object)("one", tbl.Rows(0)("name"))
        Assert.Equal(2, tbl.Rows.Count)
        Assert.Equal(New Object() {1, "two"}, CType(back(2), BArray).ToArray())
        Assert.Equal(Of Object)("v", CType(back(3), BObject)("k"))
    End Sub

    <Fact>
    Public Sub TypedReadFillsTheClass()
        Dim bytes = Serializer.SerializeObject(NewSample())
        For Each back In {Serializer.DeserializeObject(Of Sample)(bytes),
                          CType(Serializer.DeserializeObject(New MemoryStream(bytes), GetType(Sample)), Sample)}
            Assert.Equal("héllo", back.Text)
            Assert.Equal(-7, back.Count)
            Assert.Equal("z"c, back.Letter)
            ' With the target type known, the stored number 2 is converted back to Level.High.
            Assert.Equal(Level.High, back.Rank)
            Assert.Equal("kid", back.Child.Name)
            Assert.Equal({"a", "b"}, back.Tags)
            Assert.Equal({3, 4}, back.Numbers)
            Assert.Equal(1, back.Scores("x"))
            ' The serialized Hidden value "changed" was never written, so the value set by the
            ' constructor remains.
            Assert.Equal("from constructor", back.Hidden)
        Next
    End Sub

    <Fact>
    Public Sub AnonymousTypeRoundTrip()
        ' The template supplies only the anonymous type to create; its values "" and 0 must not
        ' appear in the result.
        Dim template = New With {.Name = "", .Age = 0}
        Dim bytes = Serializer.SerializeObject(New With {.Name = "x", .Age = 3})
        Dim back = Serializer.DeserializeAnonymousType(New MemoryStream(bytes), template)
        Assert.Equal("x", back.Name)
        Assert.Equal(3, back.Age)
    End Sub

    <Fact>
    Public Sub PrefixLongerThanTheDataThrows()
        ' An Ilist flag with a count of 5 but only two bytes after it.
        Assert.Throws(Of InvalidDataException)(Function() Serializer.DeserializeObject(New Byte() {ObjectFlag.Ilist, 5, 0, 0}))
        ' A string whose byte-count prefix says 9 but holds two.
        Assert.Throws(Of InvalidDataException)(Function() Serializer.DeserializeObject(New Byte() {ObjectFlag.M_String, 9, 65, 66}))
        ' ReadBytes on a bare ByteArray must also throw InvalidDataException when the data is
        ' shorter than needed.
        Assert.Throws(Of InvalidDataException)(Function() New ByteArray(New Byte() {3, 1}).ReadBytes())
    End Sub
End Class
