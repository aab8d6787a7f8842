Imports Bino.ReflectionHelper
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Collections
Imports System.Linq
Imports System.Data
Imports System.Drawing

''' <summary>
''' The type uses a one-byte flag followed by a payload for every value. Containers write a count
''' and then recurse for each element. Reading mirrors this: it first tries the scalar flags, then
''' builds containers, using an optional target Type as a hint for element and property types.
''' </summary>
Public Class Serializer
    Private Delegate Sub deReadOther(ByVal obj As Object)
    ''' <summary>
    ''' Signature for the per-type writers in otherWriteTypeDic: each receives the output buffer and
    ''' the boxed value and must write the flag byte before the payload.
    ''' </summary>
    Private Delegate Sub deWriteOther(ByVal ms As ByteArray, ByVal obj As Object)
    ''' <summary>
    ''' Caches, per type, the public instance properties that WriteObject serializes, so reflection
    ''' and attribute scanning happen once per type; it is concurrent because serialization can run
    ''' on many threads at once.
    ''' </summary>
    Private Shared ReadOnly typeDic As New ConcurrentDictionary(Of Type, Reflection.PropertyInfo())
    ''' <summary>
    ''' Maps an exact runtime type to its writer; it is filled once by the shared constructor and
    ''' only read afterwards.
    ''' </summary>
    Private Shared ReadOnly otherWriteTypeDic As New Dictionary(Of Type, deWriteOther)
    Private Shared ReadOnly otherReadTypeDic As New Dictionary(Of Type, deReadOther)

    Shared Sub New()
        ' Runs before the first use of the class, so WriteObject can always find the scalar
        ' writers; calling RegistyOtherWriteType again would throw, because Dictionary.Add rejects
        ' duplicate keys.
        RegistyOtherWriteType()
    End Sub

    Public Shared Function SerializeObject(ByVal o As Object) As Byte()
        Using ms As New ByteArray
            WriteObject(ms, o)
            ' The bytes are copied out inside the Using block, before the buffer is disposed.
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Sub RegistyOtherWriteType()
        ' These types are looked up by exact GetType() in WriteObject's final branch, after the
        ' inline checks for Boolean, Byte, Integer and String have failed.
        otherWriteTypeDic.Add(GetType(SByte), Sub(buf, obj)
                                                 buf.WriteByte(ObjectFlag.int8)
                                                 buf.WriteByte(CByte(CSByte(obj) And &HFF))
                                             End Sub)
        otherWriteTypeDic.Add(GetType(Int16), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.int16)
                                                  ' Int16 and UInt16 share the variable-length integer
                                                  ' encoding used for Int32; the reader narrows them
                                                  ' back with CShort or CUShort.
                                                  buf.WriteVarInt(obj)
                                              End Sub)
        otherWriteTypeDic.Add(GetType(UInt16), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.uint16)
                                                  buf.WriteVarInt(obj)
                                              End Sub)
        otherWriteTypeDic.Add(GetType(UInt32), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.uint32)
                                                  buf.WriteUInt32(obj)
                                              End Sub)
        otherWriteTypeDic.Add(GetType(UInt64), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.uint64)
                                                  buf.WriteUInt64(obj)
                                              End Sub)
        otherWriteTypeDic.Add(GetType(Int64), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.int64)
                                                  buf.WriteInt64(obj)
                                              End Sub)
        otherWriteTypeDic.Add(GetType(DateTime), Sub(buf, obj)
                                                  buf.WriteByte(ObjectFlag.M_Date)
                                                  ' Only whole seconds are kept: a time of
                                                  ' 10:15:30.750 is written as "…10:15:30", and its
                                                  ' Kind is not stored either.
                                                  buf.WriteString(CDate(obj).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                                              End Sub)
        otherWriteTypeDic.Add(GetType(Char), Sub(buf, obj)
                                                 buf.WriteByte(ObjectFlag.M_Char)
                                                 buf.WriteString(Convert.ToString(obj))
                                             End Sub)
        otherWriteTypeDic.Add(GetType(Decimal), Sub(buf, obj)
                                                    buf.WriteByte(ObjectFlag.M_Decimal)
                                                    buf.WriteDecimal(obj)
                                                End Sub)
        otherWriteTypeDic.Add(GetType(Single), Sub(buf, obj)
                                                   buf.WriteByte(ObjectFlag.single)
                                                   buf.WriteSingle(obj)
                                               End Sub)
        otherWriteTypeDic.Add(GetType(Double), Sub(buf, obj)
                                                   buf.WriteByte(ObjectFlag.double)
                                                   buf.WriteDouble(obj)
                                               End Sub)

    End Sub

    Public Shared Sub RegistyOtherReadType()

    End Sub


    Private Shared Sub WriteObject(ByVal ms As ByteArray, ByVal o As Object)
        ' DBNull is mapped to the same Null flag as Nothing, so empty DataTable cells take one
        ' byte.
        If o Is Nothing OrElse IsDBNull(o) Then
            ms.WriteByte(ObjectFlag.Null)
            Return
        End If

        If TypeOf o Is Boolean Then
            ms.WriteByte(ObjectFlag.bool)
            ms.WriteBool(o)
        ElseIf TypeOf o Is Byte Then
            ms.WriteByte(ObjectFlag.uint8)
            ms.WriteByte(o)
        ElseIf TypeOf o Is Integer Then
            ms.WriteByte(ObjectFlag.int32)
            ms.WriteVarInt(o)
        ElseIf TypeOf o Is String Then
            ms.WriteByte(ObjectFlag.M_String)
            ms.WriteString(o.ToString())
        ElseIf TypeOf o Is Array Then
            ' For Each on an Array visits every element of every dimension in row-major order and
            ' Length counts them all, so a multidimensional array is written flat and reads back
            ' one-dimensional.
            Dim arr As Array = o
            ms.WriteByte(ObjectFlag.Array)
            ms.WriteVarInt(arr.Length)
            For Each item As Object In o
                WriteObject(ms, item)
            Next
        ElseIf TypeOf o Is BArray Then
            Dim lst As BArray = o
            ms.WriteByte(ObjectFlag.BArray)
            ms.WriteVarInt(lst.Count)
            For Each item As Object In lst
                WriteObject(ms, item)
            Next
        ElseIf TypeOf o Is IList Then
            Dim lst As IList = o
            ms.WriteByte(ObjectFlag.Ilist)
            ms.WriteVarInt(lst.Count)
            For Each item As Object In o
                WriteObject(ms, item)
            Next
        ElseIf TypeOf o Is DataTable Then
            Dim tbl As DataTable = o
            ms.WriteByte(ObjectFlag.DataTable)
            ' Layout: row count, column count, every column name, then each row's cells in column
            ' order; column types are not written.
            ms.WriteVarInt(tbl.Rows.Count)
            ms.WriteVarInt(tbl.Columns.Count)
            For i As Integer = 0 To tbl.Columns.Count - 1
                ms.WriteString(tbl.Columns(i).ColumnName)
            Next
            For Each row As DataRow In tbl.Rows
                For i As Integer = 0 To tbl.Columns.Count - 1
                    WriteObject(ms, row(i))
                Next
            Next
        ElseIf TypeOf o Is BObject Then
            Dim dic As BObject = o
            ms.WriteByte(ObjectFlag.BObject)
            ms.WriteVarInt(dic.Count)
            ' Entries are written as alternating key and value, each with its own flag, so keys
            ' may be of any supported type.
            For Each entry As DictionaryEntry In dic
                WriteObject(ms, entry.Key)
                WriteObject(ms, entry.Value)
            Next
        ElseIf TypeOf o Is IDictionary Then
            Dim dic As IDictionary = o
            ms.WriteByte(ObjectFlag.IDictionary)
            ms.WriteVarInt(dic.Count)
            For Each entry As DictionaryEntry In dic
                WriteObject(ms, entry.Key)
                WriteObject(ms, entry.Value)
            Next
        ElseIf TypeOf o Is Color Then
            ms.WriteByte(ObjectFlag.M_Color)
            ' The colour is packed into a single ARGB Integer, so alpha, red, green and blue
            ' survive, but not any colour name.
            ms.WriteVarInt(CType(o, Color).ToArgb())
        Else
            Dim tp As Type = o.GetType()
            If otherWriteTypeDic.ContainsKey(tp) Then
                otherWriteTypeDic(tp)(ms, o)
            ElseIf TypeOf o Is [Enum] Then
                ' Enums never match otherWriteTypeDic, because their runtime type is the enum type
                ' itself. They are written by underlying type: an enum based on Byte with value 3
                ' becomes flag int32 plus varint 3, and reads back as a plain Integer when no type
                ' hint is given.
                Dim btp As Type = [Enum].GetUnderlyingType(tp)
                If btp Is GetType(Long) Then
                    ms.WriteByte(ObjectFlag.int64)
                    ms.WriteInt64(CLng(o))
                ElseIf btp Is GetType(UInteger) OrElse btp Is GetType(ULong) Then
                    ms.WriteByte(ObjectFlag.uint64)
                    ms.WriteUInt64(CULng(o))

                Else
                    ms.WriteByte(ObjectFlag.int32)
                    ms.WriteVarInt(CType(o, Integer))
                End If
            ElseIf TypeOf o Is Object Then

                ' Any other object is written as its writable, non-ignored public properties, in
                ' the cached order, as name/value pairs; the names let the reader match properties
                ' without relying on order.
                Dim prs As Reflection.PropertyInfo() = AddType(tp)
                If prs Is Nothing Then Return
                ms.WriteByte(ObjectFlag.Object)
                ms.WriteVarInt(prs.Length)
                For Each pi As Reflection.PropertyInfo In prs
                    ms.WriteString(pi.Name)
                    WriteObject(ms, GetPropertyValue(Of Object)(o, pi))
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Decodes only the self-contained scalar flags. It returns Nothing for Null, for container
    ''' flags and for unknown flags, leaving those to DeserializeObject.
    ''' </summary>
    Private Shared Function ReadData(ByVal b As ByteArray, ByVal flag As ObjectFlag) As Object


        Select Case flag
            Case ObjectFlag.uint8
                Return b.ReadByte()

            Case ObjectFlag.int8
                Dim v As Integer = b.ReadByte()
                Return CSByte(If(v > 127, v - 256, v))

            Case ObjectFlag.bool
                Return b.readBool()

            Case ObjectFlag.int16
                Return CShort(b.ReadVarInt())

            Case ObjectFlag.uint16
                Return CUShort(b.ReadVarInt())

            Case ObjectFlag.int32
                Return b.ReadVarInt()

            Case ObjectFlag.uint32
                Return b.ReadUInt32()

            Case ObjectFlag.int64
                Return b.ReadInt64()

            Case ObjectFlag.uint64
                Return b.ReadUInt64()

            Case ObjectFlag.M_Decimal
                Return b.ReadDecimal()

            Case ObjectFlag.M_String
                Return b.ReadString()

            Case ObjectFlag.M_Char
                Return CChar(b.ReadString())

            Case ObjectFlag.single
                Return b.ReadSingle()

            Case ObjectFlag.double
                Return b.ReadDouble()

            Case ObjectFlag.M_Date
                ' The text is written and parsed with the invariant culture, so any culture reads it.
                Return Date.Parse(b.ReadString(), Globalization.CultureInfo.InvariantCulture)


            Case ObjectFlag.M_Color
                Return Color.FromArgb(b.ReadVarInt())

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads one value from the start of the array; any bytes after that value are ignored.
    ''' </summary>
    Public Shared Function DeserializeObject(ByVal buf() As Byte, Optional ByVal tp As Type = Nothing) As Object
        Return DeserializeObject(New MemoryStream(buf), tp)
    End Function

    ''' <summary>
    ''' Nested values are read by recursive calls that pass the same MemoryStream, so the stream
    ''' position is the state carrying progress from one element to the next. Each call only wraps
    ''' the stream in a new ByteArray.
    ''' </summary>
    Public Shared Function DeserializeObject(ByVal buf As MemoryStream, Optional ByVal tp As Type = Nothing) As Object
        Dim b As New ByteArray(buf)
        Dim flag As ObjectFlag = CType(b.ReadByte(), ObjectFlag)
        Dim o = ReadData(b, flag)
        ' Boxed scalars such as False or 0 are not Nothing, so every scalar returns here; only
        ' Null, containers and unknown flags continue. With an enum type as the hint, the number
        ' comes back as that enum.
        If o IsNot Nothing Then Return If(tp IsNot Nothing AndAlso tp.IsEnum, [Enum].ToObject(tp, o), o)
        Select Case flag
            Case ObjectFlag.Null
                Return Nothing
            Case ObjectFlag.Array
                Dim cnt As Integer = ReadCount(b, buf)
                Dim itemtp As Type = Nothing
                Dim arr As Array
                If tp IsNot Nothing Then
                    ' With tp = GetType(Integer()), an Integer array is created and each item is
                    ' read with Integer as its hint; a non-array tp yields Nothing and falls back
                    ' to Object.
                    itemtp = GetArrayItemType(tp)
                    If itemtp Is Nothing Then itemtp = GetType(Object)
                    arr = Array.CreateInstance(itemtp, cnt)
                Else
                    arr = Array.CreateInstance(GetType(Object), cnt)
                End If
                For i As Integer = 0 To cnt - 1
                    arr(i) = DeserializeObject(buf, itemtp)
                Next
                Return arr
            Case ObjectFlag.BArray
                Dim cnt As Integer = ReadCount(b, buf)
                Dim lst As New BArray()
                For i As Integer = 0 To cnt - 1
                    ' BArray and BObject elements are read without type hints, so nested objects
                    ' come back as BObject.
                    lst.Add(DeserializeObject(buf))
                Next
                Return lst
            Case ObjectFlag.BObject
                Dim cnt As Integer = ReadCount(b, buf)
                Dim dic As New BObject()
                For i As Integer = 0 To cnt - 1
                    Dim key As Object = DeserializeObject(buf)
                    Dim value As Object = DeserializeObject(buf)
                    dic.Add(key, value)
                Next
                Return dic
            Case ObjectFlag.IDictionary
                Dim cnt As Integer = ReadCount(b, buf)
                Dim keytp As Type = Nothing, valuetp As Type = Nothing
                Dim dic As IDictionary

                If tp IsNot Nothing Then
                    ' tp must have a public parameterless constructor and implement IDictionary.
                    ' When it has two generic arguments, such as Dictionary(Of String, Integer),
                    ' keys and values are read with those types as hints.
                    dic = Activator.CreateInstance(tp)
                    If GetDictionaryType(tp, keytp, valuetp) Then
                        For i As Integer = 0 To cnt - 1
                            Dim key As Object = DeserializeObject(buf, keytp)
                            Dim value As Object = DeserializeObject(buf, valuetp)
                            dic.Add(key, value)
                        Next
                    Else
                        For i As Integer = 0 To cnt - 1
                            ' Without generic arguments, every key is converted to String; values
                            ' get no hint.
                            Dim key As String = CStr(DeserializeObject(buf, GetType(String)))
                            Dim value As Object = DeserializeObject(buf, Nothing)
                            dic.Add(key, value)
                        Next
                    End If

                Else
                    ' Without a hint, any dictionary, including one originally of another type, is
                    ' rebuilt as a BObject.
                    dic = New BObject()
                    For i As Integer = 0 To cnt - 1
                        Dim key As Object = DeserializeObject(buf)
                        Dim value As Object = DeserializeObject(buf)
                        dic.Add(key, value)
                    Next
                End If
                Return dic
            Case ObjectFlag.Ilist
                Dim cnt As Integer = ReadCount(b, buf)
                Dim itemtp As Type = Nothing, lst As IList
                If tp IsNot Nothing Then
                    ' tp must be creatable without arguments and implement IList; its item hint
                    ' comes from its own or its base class's first generic argument.
                    lst = Activator.CreateInstance(tp)
                    itemtp = GetListItemType(tp)
                Else
                    lst = New List(Of Object)()
                End If
                For i As Integer = 0 To cnt - 1
                    lst.Add(DeserializeObject(buf, itemtp))
                Next
                Return lst

            Case ObjectFlag.DataTable
                Dim rowcnt As Integer = ReadCount(b, buf)
                Dim colcnt As Integer = ReadCount(b, buf)
                Dim tbl As New DataTable()
                For i As Integer = 0 To colcnt - 1
                    ' Columns.Add(name) creates String columns, so the reloaded table does not
                    ' keep the original column types.
                    tbl.Columns.Add(b.ReadString())
                Next
                For i As Integer = 0 To rowcnt - 1
                    Dim row As DataRow = tbl.NewRow()
                    For j As Integer = 0 To colcnt - 1
                        ' Cells written as Null are read back as Nothing.
                        row(j) = DeserializeObject(buf)
                    Next
                    tbl.Rows.Add(row)
                Next
                Return tbl

            Case ObjectFlag.Object
                Dim cnt As Integer = ReadCount(b, buf)
                ' With no target type, the name/value pairs become a BObject keyed by property
                ' name.
                If tp Is Nothing Then
                    Dim dic = New BObject()
                    For i As Integer = 0 To cnt - 1
                        Dim key As String = b.ReadString()
                        dic(key) = DeserializeObject(buf)
                    Next
                    Return dic
                Else
                    ' A type with no parameterless constructor, such as an anonymous type, is created
                    ' without running any constructor.
                    Dim obj = If(tp.GetConstructor(Type.EmptyTypes) Is Nothing, RuntimeHelpers.GetUninitializedObject(tp), Activator.CreateInstance(tp))
                    For i As Integer = 0 To cnt - 1
                        Dim key As String = b.ReadString()
                        ' Names are matched case-sensitively against tp's public properties.
                        ' Properties absent from the data keep whatever the constructor set.
                        Dim pi As Reflection.PropertyInfo = tp.GetProperty(key)
                        If pi IsNot Nothing Then
                            Dim pv = DeserializeObject(buf, pi.PropertyType)
                            SetPropertyValue(obj, pi, pv)
                        Else
                            ' The value for an unknown property must still be read, so the stream
                            ' stays aligned for the next name; the result is discarded.
                            DeserializeObject(buf)
                        End If

                    Next
                    Return obj
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Passes GetType(t) as the hint, so nested arrays, lists, dictionaries and objects get typed
    ''' rather than generic containers.
    ''' </summary>
    Public Shared Function DeserializeObject(Of t)(ByVal buf() As Byte) As t
        Return CType(DeserializeObject(buf, GetType(t)), t)
    End Function
    Public Shared Function DeserializeObject(Of t)(ByVal buf As MemoryStream) As t
        Return CType(DeserializeObject(buf, GetType(t)), t)
    End Function

    ''' <summary>
    ''' The anonymousTypeObject argument only lets the compiler infer T; its value is never read.
    ''' </summary>
    Public Shared Function DeserializeAnonymousType(Of T)(buf As MemoryStream, anonymousTypeObject As T) As T
        Return CType(DeserializeObject(buf, GetType(T)), T)
    End Function


    ''' <summary>
    ''' Every element takes at least one flag byte, so a count above the bytes left cannot be valid.
    ''' For example, with 3 bytes remaining a count of 5 throws InvalidDataException before any
    ''' allocation is attempted; negative counts are rejected too.
    ''' </summary>
    Private Shared Function ReadCount(ByVal b As ByteArray, ByVal buf As MemoryStream) As Integer
        Dim cnt As Integer = b.ReadVarInt()
        If cnt < 0 OrElse cnt > buf.Length - buf.Position Then Throw New InvalidDataException()
        Return cnt
    End Function

    ''' <summary>
    ''' GetElementType returns Nothing for a non-array type; the caller then falls back to Object.
    ''' </summary>
    Private Shared Function GetArrayItemType(ByVal type As Type) As Type

        Return type.GetElementType()
    End Function

    ''' <summary>
    ''' For List(Of Integer) this returns Integer. For a class inheriting List(Of String) the type
    ''' itself has no generic arguments, so the base type's first argument, String, is used.
    ''' </summary>
    Private Shared Function GetListItemType(ByVal type As Type) As Type
        Dim args() As Type = type.GetGenericArguments()
        If args IsNot Nothing AndAlso args.Length > 0 Then Return args(0)
        args = type.BaseType.GetGenericArguments()
        If args IsNot Nothing AndAlso args.Length > 0 Then Return args(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Succeeds only when the type has at least two generic arguments, taking the first two as key
    ''' and value types; otherwise the ByRef outputs are left unchanged.
    ''' </summary>
    Private Shared Function GetDictionaryType(ByVal type As Type, ByRef keytp As Type, ByRef valuetp As Type) As Boolean
        Dim args() As Type = type.GetGenericArguments()
        If args IsNot Nothing AndAlso args.Length > 1 Then
            keytp = args(0)
            valuetp = args(1)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' GetOrAdd may run the factory more than once when threads race on a new type, but every run
    ''' builds the same list, so whichever array is stored is equivalent.
    ''' </summary>
    Private Shared Function AddType(ByVal tp As Type) As Reflection.PropertyInfo()
        If tp IsNot Nothing Then Return typeDic.GetOrAdd(tp, Function()
                                                                 ' Only public instance properties are considered;
                                                                 ' fields and static or non-public members are never
                                                                 ' serialized.
                                                                 Dim prs As Reflection.PropertyInfo() = tp.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                                                                 Dim prlst As New List(Of Reflection.PropertyInfo)
                                                                 prlst.AddRange(prs)
                                                                 For Each prinfo In prs
                                                                     If Not prinfo.CanWrite Then
                                                                         ' Removing from the separate prlst copy while
                                                                         ' looping over the prs array avoids changing the
                                                                         ' collection being enumerated. Read-only properties
                                                                         ' are dropped because the reader could not set them.
                                                                         prlst.Remove(prinfo)
                                                                         Continue For
                                                                     End If
                                                                     For Each o In prinfo.GetCustomAttributes(False)
                                                                         ' Properties marked with BinoIgnoreAttribute are
                                                                         ' left out of both writing and the cached list.
                                                                         If TypeOf o Is Bino.BinoIgnoreAttribute Then
                                                                             prlst.Remove(prinfo)
                                                                             Exit For
                                                                         End If
                                                                     Next
                                                                 Next
                                                                 Return prlst.ToArray()
                                                             End Function)
        ' Nothing is returned only when tp is Nothing; WriteObject then writes no bytes at all for
        ' that value.
        Return Nothing
    End Function


End Class
