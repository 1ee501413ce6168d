' Part of the Visual Studio stand-in: the EnvDTE and VCProjectEngine interfaces have hundreds of
' members, so each plain class here holds only the members the macros call, and Castle's
' DynamicProxy makes the interface objects that forward each call to it by name.
Imports System.Runtime.CompilerServices
Imports Castle.DynamicProxy

Namespace VsStandIn

''' <summary>The interfaces a plain class stands in for; the first is the proxy's main one.</summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class StandInForAttribute
    Inherits Attribute
    Public ReadOnly Interfaces As Type()
    Public Sub New(ByVal ParamArray interfaces As Type())
        Me.Interfaces = interfaces
    End Sub
End Class

Public Module Proxies
    Private ReadOnly Generator As New ProxyGenerator()
    Private ReadOnly ProxyOf As New ConditionalWeakTable(Of Object, Object)
    Private ReadOnly TargetOf As New ConditionalWeakTable(Of Object, Object)

    ''' <summary>
    ''' The one proxy of a plain object, made for the given interfaces or else those its class
    ''' names; anything else is returned as it is.
    ''' </summary>
    Public Function Wrap(ByVal target As Object, ByVal ParamArray interfaces As Type()) As Object
        If target Is Nothing Then Return Nothing
        Dim proxy As Object = Nothing
        If ProxyOf.TryGetValue(target, proxy) Then Return proxy
        If interfaces.Length = 0 Then
            Dim standIn = CType(Attribute.GetCustomAttribute(target.GetType(), GetType(StandInForAttribute)), StandInForAttribute)
            If standIn Is Nothing Then Return target
            interfaces = standIn.Interfaces
        End If
        ' Mono's proxy type lists only the interfaces named to it, so the ones they inherit are
        ' named too.
        Dim all = interfaces.SelectMany(Function(i) {i}.Concat(i.GetInterfaces())).Distinct()
        proxy = Generator.CreateInterfaceProxyWithoutTarget(interfaces(0), all.Skip(1).ToArray(), New Forwarder(target))
        ProxyOf.Add(target, proxy)
        TargetOf.Add(proxy, target)
        Return proxy
    End Function

    ''' <summary>The plain object behind a proxy, or the object itself.</summary>
    Public Function Unwrap(ByVal o As Object) As Object
        Dim target As Object = Nothing
        If o IsNot Nothing AndAlso TargetOf.TryGetValue(o, target) Then Return target
        Return o
    End Function

    Private Class Forwarder
        Implements IInterceptor
        Private ReadOnly Target As Object

        Public Sub New(ByVal target As Object)
            Me.Target = target
        End Sub

        Public Sub Intercept(ByVal invocation As IInvocation) Implements IInterceptor.Intercept
            Dim args = invocation.Arguments.Select(AddressOf Unwrap).ToArray()
            Dim method = Target.GetType().GetMethods().FirstOrDefault(
                Function(m) m.Name = invocation.Method.Name AndAlso m.GetParameters().Length = args.Length)
            If method Is Nothing Then
                Throw New NotImplementedException(invocation.Method.DeclaringType.Name & "." & invocation.Method.Name & " is not in the stand-in")
            End If
            Dim result As Object
            Try
                result = method.Invoke(Target, args)
            Catch ex As Reflection.TargetInvocationException
                Throw ex.InnerException
            End Try
            If TypeOf result Is IEnumerator Then
                Dim items As New ArrayList()
                Dim e = CType(result, IEnumerator)
                While e.MoveNext()
                    items.Add(Wrap(e.Current))
                End While
                result = items.GetEnumerator()
            End If
            invocation.ReturnValue = Wrap(result)
        End Sub
    End Class
End Module

End Namespace
