' Unit tests for the helpers under the Serializer: the ByteArray read and write pairs, the BObject
' indexer, and ReflectionHelper. Person provides one public field, a property with a default, a
' read-only property, an instance function, a Sub and a Shared function. Each assertion states the
' result the helpers must give.
Imports Xunit

Public Class HelperTests
    Public Class Person
        Public Field As Integer
        Public Property Name As String
        Public Property Age As Integer = 40
        ''' <summary>
        ''' Read-only, so ReflectionHelper.GetProperties is expected to leave it out.
        ''' </summary>
        Public ReadOnly Property Id As Integer

        Public Function Greet(ByVal greeting As String, ByVal times As Integer) As String
            Return String.Concat(Enumerable.Repeat(greeting & " " & Name & ";", times))
        End Function

        Public Sub Rename(ByVal newName As String)
            Name = newName
        End Sub

        Public Shared Function Twice(ByVal x As Long) As Long
            Return x * 2
        End Function
    End Class

    <Fact>
    Public Sub ByteArrayReadsWhatItWrote()
        Using buf As New ByteArray()
            ' The values are written in order and must be read back in the same order, because the
            ' buffer carries no field markers.
            buf.WriteVarInt(300)
            buf.WriteVarInt(-1)
            buf.WriteString("é")
            buf.WriteBool(True)
            buf.WriteInt64(-2)
            buf.WriteUInt64(ULong.MaxValue)
            buf.WriteUInt32(7)
            buf.WriteSingle(1.5F)
            buf.WriteDouble(2.5)
            buf.WriteDecimal(3.25D)
            buf.WriteObj(New List(Of String) From {"in", "between"})
            buf.WriteString(Nothing)
            ' Each write moves Position forward, so after the last write Position sits at the end
            ' of the buffer.
            Assert.Equal(buf.Length, buf.Position)

            ' The copy is read from its start, while the original stays at its end.
            Dim copy = buf.clone()
            Assert.Equal(buf.ToArray(), copy.ToArray())
            ' Pins the exact leading bytes of the two varints and the string, so any change to the
            ' wire layout fails here.
            Assert.Equal(New Byte() {172, 2, 255, 255, 255, 255, 15, 2, &HC3, &HA9}, copy.ToArray().Take(10).ToArray())
            Assert.Equal(300, copy.ReadVarInt())
            Assert.Equal(-1, copy.ReadVarInt())
            Assert.Equal("é", copy.ReadString())
            Assert.True(copy.readBool())
            Assert.Equal(-2L, copy.ReadInt64())
            Assert.Equal(ULong.MaxValue, copy.ReadUInt64())
            Assert.Equal(7UI, copy.ReadUInt32())
            Assert.Equal(1.5F, copy.ReadSingle())
            Assert.Equal(2.5, copy.ReadDouble())
            Assert.Equal(3.25D, copy.ReadDecimal())
            Assert.Equal({"in", "between"}, copy.ReadObj(Of List(Of String))())
            ' A string written as Nothing reads back as an empty string, not as Nothing.
            Assert.Equal("", copy.ReadString())
            Assert.Equal(copy.Length, copy.Position)
        End Using
    End Sub

    <Fact>
    Public Sub BObjectIndexerAddsOrReplaces()
        Dim bag As New BObject()
        bag("a") = 1
        bag("a") = 2
        bag("b") = 3
        Assert.Equal(2, bag.Count)
        Assert.Equal(2, bag("a"))
        ' A missing key gives Nothing instead of throwing, and assigning an existing key replaces
        ' its value without adding a second entry, so Count is 2.
        Assert.Null(bag("missing"))
    End Sub

    <Fact>
    Public Sub ReflectionHelperReadsWritesAndCalls()
        ' Only the two settable properties are listed, in declaration order; Id is read-only and
        ' Field is a field.
        Assert.Equal({"Name", "Age"}, ReflectionHelper.GetProperties(GetType(Person)).Select(Function(p) p.Name))
        Assert.Equal("Field", ReflectionHelper.GetFields(GetType(Person)).Single().Name)

        ' Create runs the constructor, so the Age initializer gives 40.
        Dim p1 = ReflectionHelper.Create(Of Person)()
        Assert.Equal(40, p1.Age)
        Dim p2 = CType(ReflectionHelper.Create(GetType(Person)).Invoke(), Person)

        Dim ageInfo = GetType(Person).GetProperty("Age")
        ReflectionHelper.SetPropertyValue(p1, ageInfo, 41)
        ReflectionHelper.SetPropertyValue(p1, "Name", "Ann")
        ReflectionHelper.SetPropertyValue(GetType(Person), p2, "Name", "Bob")
        ReflectionHelper.SetPropertyValue(p2, "Name", Nothing)
        ReflectionHelper.SetPropertyValue(p2, "NoSuchName", 1)
        Assert.Equal(41, ReflectionHelper.GetPropertyValue(p1, ageInfo))
        Assert.Equal(Of Object)("Ann", ReflectionHelper.GetPropertyValue(p1, "Name"))
        Assert.Equal(Of Object)("Bob", ReflectionHelper.GetPropertyValue(p2, "Name"))
        Assert.Null(ReflectionHelper.GetPropertyValue(p2, "NoSuchName"))

        Assert.Equal(Of Object)("hi Ann;hi Ann;", ReflectionHelper.FastMethodInvoke(p1, GetType(Person).GetMethod("Greet"), "hi", 2))
        ' A Sub returns Nothing through the invoker, but its side effect still applies, as the
        ' next line checks.
        Assert.Null(ReflectionHelper.FastMethodInvoke(p1, GetType(Person).GetMethod("Rename"), "Cy"))
        Assert.Equal("Cy", p1.Name)
        ' Twice is Shared, so the target is Nothing. The argument is passed as 5L to match the
        ' Long parameter, giving 5 × 2 = 10.
        Assert.Equal(10L, ReflectionHelper.FastMethodInvoke(Nothing, GetType(Person).GetMethod("Twice"), 5L))
    End Sub
End Class
