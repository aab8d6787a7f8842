Imports System.Reflection
Public Class ReflectionHelper
    ''' <summary>
    ''' Returns only public instance properties that have a setter, so read-only properties are left
    ''' out of the list.
    ''' </summary>
    Public Shared Function GetProperties(ByVal type As Type) As PropertyInfo()
        Dim props As New Generic.List(Of PropertyInfo)
        For Each prop As PropertyInfo In type.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If prop.CanWrite Then
                props.Add(prop)
            End If
        Next
        Return props.ToArray()
    End Function

    Public Shared Function GetFields(ByVal type As Type) As FieldInfo()
        Return type.GetFields(BindingFlags.Instance Or BindingFlags.Public)
    End Function


    ''' <summary>
    ''' Passes obj and the arguments to the invoker that DynamicCalls returns for this method, and
    ''' returns the invoker's result.
    ''' </summary>
    Public Shared Function FastMethodInvoke(ByVal obj As Object, ByVal method As MethodInfo, ByVal ParamArray parameters As Object()) As Object
        Return DynamicCalls.GetMethodInvoker(method).Invoke(obj, parameters)
    End Function

    ''' <summary>
    ''' Gets the creator for T, calls it with no arguments and casts the result to T.
    ''' </summary>
    Public Shared Function Create(Of T)() As T
        Return CType(Create(GetType(T)).Invoke(), T)
    End Function

    Public Shared Function Create(ByVal type As Type) As FastCreateInstanceHandler
        Return DynamicCalls.GetInstanceCreator(type)
    End Function

    ''' <summary>
    ''' Does nothing when the property is Nothing, has no setter, or the value is Nothing, so this
    ''' overload never sets a property to Nothing. Otherwise it writes through the setter handler
    ''' from DynamicCalls.
    ''' </summary>
    Public Shared Sub SetPropertyValue(ByVal obj As Object, ByVal ProInfo As PropertyInfo, ByVal value As Object)
        If ProInfo IsNot Nothing Then
            If ProInfo.CanWrite Then
                Dim handler As FastPropertySetHandler
                handler = DynamicCalls.GetPropertySetter(ProInfo)
                If value IsNot Nothing Then
                    handler.Invoke(obj, value)
                End If
            End If
        End If
    End Sub

    Public Shared Sub SetPropertyValue(ByVal obj As Object, ByVal propertyName As String, ByVal value As Object)
        SetPropertyValue(obj.GetType(), obj, propertyName, value)
    End Sub

    ''' <summary>
    ''' Looks the name up on the given type, not on obj's runtime type. An unknown name is ignored,
    ''' and a name that matches several properties makes GetProperty throw AmbiguousMatchException.
    ''' </summary>
    Public Shared Sub SetPropertyValue(ByVal type As Type, ByVal obj As Object, ByVal propertyName As String, ByVal value As Object)
        Dim proInfo As PropertyInfo = type.GetProperty(propertyName)
        If proInfo IsNot Nothing Then
            SetPropertyValue(obj, proInfo, value)
        End If
    End Sub
    ''' <summary>
    ''' Uses plain PropertyInfo.GetValue on the entity's runtime type and returns Nothing for an
    ''' unknown name; a Nothing entity fails at GetType.
    ''' </summary>
    Public Shared Function GetPropertyValue(Of t)(ByVal entity As t, ByVal propertyName As String) As Object
        Dim proInfo As Reflection.PropertyInfo = entity.GetType().GetProperty(propertyName)
        If proInfo IsNot Nothing Then
            Return proInfo.GetValue(entity, Nothing)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Unlike the name-based overload, this one reads through the getter handler from DynamicCalls
    ''' and does not check ProInfo for Nothing.
    ''' </summary>
    Public Shared Function GetPropertyValue(Of t)(ByVal entity As t, ByVal ProInfo As Reflection.PropertyInfo) As Object
        Dim GetterHandler As FastPropertyGetHandler = DynamicCalls.GetPropertyGetter(ProInfo)
        Return GetterHandler.Invoke(entity)

    End Function
End Class
