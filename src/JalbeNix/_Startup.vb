' Hosts the macro project: the site calls SetSite and SetTitle, then Startup. Startup copies each
' environment event source and the DTE object from the site into the shared EnvironmentEvents and
' _ApplicationObjects fields that the other modules read. Startup dereferences m_pSite, so SetSite
' must come first. Shutdown releases the site and then, through ShutdownHelper, each of those
' shared objects, setting every field to Nothing after its release. The class also serves as the
' Visual Basic runtime host and as an IWin32Window, giving runtime dialogs a title and, when
' m_Handle is set, a parent window.
Imports System.Windows.Forms

Namespace JalbeNix
''' <summary>
''' The debugger treats the class as non-user code, so stepping passes over it.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()>
Public Class _Startup
    Implements Microsoft.VisualBasic.CompilerServices.IVbHost, IWin32Window
    Public m_pSite As Microsoft.Vsa.IVsaSite
    Public m_strTitle As String
    ''' <summary>
    ''' IntPtr.Zero here means no parent window; GetParentWindow checks it.
    ''' </summary>
    Public m_Handle As IntPtr
    Public m_VBHost As Microsoft.VisualBasic.CompilerServices.HostServices

    Public Sub SetSite(ByVal o As Microsoft.Vsa.IVsaSite)
        m_pSite = o
    End Sub

    Public Sub SetTitle(ByVal str As String)
        m_strTitle = str
    End Sub

    ''' <summary>
    ''' Registers this instance as the runtime's host, so runtime UI calls ask it for the parent
    ''' window and title.
    ''' </summary>
    Public Sub PushVBHostIntoLibrary()
        m_VBHost = New Microsoft.VisualBasic.CompilerServices.HostServices()
        Microsoft.VisualBasic.CompilerServices.HostServices.VBHost = Me
    End Sub

    Public Function GetParentWindow() As System.Windows.Forms.IWin32Window Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
        ' With no handle there is no owner to give, so Nothing is returned; otherwise the instance
        ' itself is returned, and its Handle is m_Handle.
        If m_Handle.Equals(System.IntPtr.Zero) Then
            Return Nothing
        Else
            Return Me
        End If
    End Function

    Public Function GetWindowTitle() As String Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
        Return m_strTitle
    End Function

    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property


    Public Sub StartupHelper()

    End Sub

    ''' <summary>
    ''' Each shared object goes through ReleaseObject, which swallows errors, and is then cleared so
    ''' no later code reaches a released wrapper. Fields that Startup never filled are passed as
    ''' Nothing and absorbed the same way.
    ''' </summary>
    Public Sub ShutdownHelper()

        ReleaseObject(EnvironmentEvents.DTEEvents)
        EnvironmentEvents.DTEEvents = Nothing

        ReleaseObject(EnvironmentEvents.DocumentEvents)
        EnvironmentEvents.DocumentEvents = Nothing

        ReleaseObject(EnvironmentEvents.WindowEvents)
        EnvironmentEvents.WindowEvents = Nothing

        ReleaseObject(EnvironmentEvents.TaskListEvents)
        EnvironmentEvents.TaskListEvents = Nothing

        ReleaseObject(EnvironmentEvents.FindEvents)
        EnvironmentEvents.FindEvents = Nothing

        ReleaseObject(EnvironmentEvents.OutputWindowEvents)
        EnvironmentEvents.OutputWindowEvents = Nothing

        ReleaseObject(EnvironmentEvents.SelectionEvents)
        EnvironmentEvents.SelectionEvents = Nothing

        ReleaseObject(EnvironmentEvents.BuildEvents)
        EnvironmentEvents.BuildEvents = Nothing

        ReleaseObject(EnvironmentEvents.SolutionEvents)
        EnvironmentEvents.SolutionEvents = Nothing

        ReleaseObject(EnvironmentEvents.SolutionItemsEvents)
        EnvironmentEvents.SolutionItemsEvents = Nothing

        ReleaseObject(EnvironmentEvents.MiscFilesEvents)
        EnvironmentEvents.MiscFilesEvents = Nothing

        ReleaseObject(EnvironmentEvents.DebuggerEvents)
        EnvironmentEvents.DebuggerEvents = Nothing

        ReleaseObject(_ApplicationObjects.DTE)
        _ApplicationObjects.DTE = Nothing

    End Sub

    ''' <summary>
    ''' Each event source is requested by name; a source the site does not return leaves its field
    ''' as it was.
    ''' </summary>
    Sub Startup()
        StartupHelper()

        Dim o As Object

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DTEEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.DTEEvents = CType(o, EnvDTE.DTEEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DocumentEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.DocumentEvents = CType(o, EnvDTE.DocumentEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "WindowEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.WindowEvents = CType(o, EnvDTE.WindowEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "TaskListEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.TaskListEvents = CType(o, EnvDTE.TaskListEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "FindEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.FindEvents = CType(o, EnvDTE.FindEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "OutputWindowEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.OutputWindowEvents = CType(o, EnvDTE.OutputWindowEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SelectionEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.SelectionEvents = CType(o, EnvDTE.SelectionEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "BuildEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.BuildEvents = CType(o, EnvDTE.BuildEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.SolutionEvents = CType(o, EnvDTE.SolutionEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionItemsEvents")
        If Not o Is Nothing Then
            ' Solution items and miscellaneous files both arrive as ProjectItemsEvents, told apart
            ' only by the source name.
            EnvironmentEvents.SolutionItemsEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.MiscFilesEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.DebuggerEvents = CType(o, EnvDTE.DebuggerEvents)
            o = Nothing
        End If

        ' Unlike the event sources, the DTE is assigned without a Nothing check; the other modules
        ' reach the IDE through this field.
        _ApplicationObjects.DTE = CType(m_pSite.GetGlobalInstance("DTE"), EnvDTE._DTE)
    End Sub

    Sub Shutdown()
        ' The site is released before the shared objects it supplied.
        ReleaseObject(m_pSite)
        m_pSite = Nothing

        ShutdownHelper()
    End Sub
End Class
End Namespace
