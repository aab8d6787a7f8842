Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports System.Reflection

Public Delegate Function FastInvokeHandler(ByVal target As Object, ByVal parameters As Object()) As Object
Public Delegate Function FastCreateInstanceHandler() As Object
Public Delegate Sub FastPropertySetHandler(ByVal target As Object, ByVal value As Object)
Public Delegate Function FastPropertyGetHandler(ByVal target As Object) As Object

''' <summary>
''' Builds compiled delegates for methods, constructors and properties, so repeated calls avoid
''' reflection. Each delegate is compiled once per member and cached; the caches are concurrent
''' because the Serializer can run on many threads at once.
''' </summary>
Public Class DynamicCalls
    Private Shared ReadOnly invokers As New ConcurrentDictionary(Of MethodInfo, FastInvokeHandler)
    Private Shared ReadOnly creators As New ConcurrentDictionary(Of Type, FastCreateInstanceHandler)
    Private Shared ReadOnly setters As New ConcurrentDictionary(Of PropertyInfo, FastPropertySetHandler)
    Private Shared ReadOnly getters As New ConcurrentDictionary(Of PropertyInfo, FastPropertyGetHandler)

    ''' <summary>
    ''' The invoker converts each argument to its parameter's type, ignores the target for a Shared
    ''' method, and returns the result boxed, or Nothing for a Sub.
    ''' </summary>
    Public Shared Function GetMethodInvoker(ByVal method As MethodInfo) As FastInvokeHandler
        Return invokers.GetOrAdd(method, Function(m)
                                             Dim target = Expression.Parameter(GetType(Object), "target")
                                             Dim parameters = Expression.Parameter(GetType(Object()), "parameters")
                                             Dim args As Expression() = m.GetParameters().Select(Function(p, i) Expression.Convert(Expression.ArrayIndex(parameters, Expression.Constant(i)), p.ParameterType)).ToArray()
                                             Dim body As Expression = Expression.Call(If(m.IsStatic, Nothing, Instance(target, m.DeclaringType)), m, args)
                                             If m.ReturnType Is GetType(Void) Then
                                                 body = Expression.Block(body, Expression.Constant(Nothing))
                                             Else
                                                 body = Expression.Convert(body, GetType(Object))
                                             End If
                                             Return Expression.Lambda(Of FastInvokeHandler)(body, target, parameters).Compile()
                                         End Function)
    End Function

    ''' <summary>
    ''' The creator runs the type's parameterless constructor and returns the new instance boxed.
    ''' </summary>
    Public Shared Function GetInstanceCreator(ByVal type As Type) As FastCreateInstanceHandler
        Return creators.GetOrAdd(type, Function(t) Expression.Lambda(Of FastCreateInstanceHandler)(Expression.Convert(Expression.[New](t), GetType(Object))).Compile())
    End Function

    ''' <summary>
    ''' The setter casts or unboxes the value to the property's type before assigning it, so a
    ''' boxed Integer sets an Integer-based enum property.
    ''' </summary>
    Public Shared Function GetPropertySetter(ByVal prop As PropertyInfo) As FastPropertySetHandler
        Return setters.GetOrAdd(prop, Function(p)
                                          Dim target = Expression.Parameter(GetType(Object), "target")
                                          Dim value = Expression.Parameter(GetType(Object), "value")
                                          Dim body = Expression.Assign(Expression.Property(Instance(target, p.DeclaringType), p), Expression.Convert(value, p.PropertyType))
                                          Return Expression.Lambda(Of FastPropertySetHandler)(body, target, value).Compile()
                                      End Function)
    End Function

    Public Shared Function GetPropertyGetter(ByVal prop As PropertyInfo) As FastPropertyGetHandler
        Return getters.GetOrAdd(prop, Function(p)
                                          Dim target = Expression.Parameter(GetType(Object), "target")
                                          Dim body = Expression.Convert(Expression.Property(Instance(target, p.DeclaringType), p), GetType(Object))
                                          Return Expression.Lambda(Of FastPropertyGetHandler)(body, target).Compile()
                                      End Function)
    End Function

    ''' <summary>
    ''' A boxed structure is unboxed in place, so a setter changes the boxed value itself rather
    ''' than a copy of it.
    ''' </summary>
    Private Shared Function Instance(ByVal target As Expression, ByVal type As Type) As Expression
        If type.IsValueType Then Return Expression.Unbox(target, type)
        Return Expression.Convert(target, type)
    End Function
End Class
