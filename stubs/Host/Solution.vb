' Part of the Visual Studio stand-in: the solution, empty until one is opened.
Namespace VsStandIn

<StandInFor(GetType(EnvDTE.Solution))>
Public Class Solution
    Private ReadOnly Host As Dte
    Public Property FullName As String = ""
    Public ReadOnly Property Projects As New Projects()

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    Public Sub Open(ByVal fileName As String)
        Throw New NotSupportedException("solutions come with the solutions issue")
    End Sub

    ''' <summary>The project item of a file in a loaded project, or Nothing.</summary>
    Public Function FindItem(ByVal fullName As String) As ProjectItem
        Return Nothing
    End Function
End Class

<StandInFor(GetType(EnvDTE.Projects))>
Public Class Projects
    Public ReadOnly List As New List(Of Object)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As Object
        Return List(CInt(index) - 1)
    End Function
End Class

<StandInFor(GetType(EnvDTE.ProjectItem))>
Public Class ProjectItem
End Class

End Namespace
