' Part of the Visual Studio stand-in: the start, which does the host's part for one macro. It
' opens the documents (and the solution) given, loads the built macros, creates their _Startup
' and hands it the site as the macro host does, runs the macro, calls Shutdown, saves the changed
' documents, and prints the Output window's panes and the addresses the browser was sent to.
Imports System.Reflection
Imports System.Threading

Namespace VsStandIn

Public Module Start
    Public Const Usage As String = "usage: VSHost.exe App.dll Namespace.Module.Macro [--solution FILE.sln] [--open FILE]... " &
        "[--caret LINE,COLUMN | --select ANCHORLINE,ANCHORCOLUMN,LINE,COLUMN] [--output] [--globals FILE]"

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Dim host = Run(args)
        For Each pane In host.OutputWindow.OutputWindowPanes.List
            If pane.Text <> "" Then Console.WriteLine("=== Output pane: " & pane.Name & " ===" & vbLf & pane.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
        Next
        For Each url In host.Navigated
            Console.WriteLine("Navigated to " & url)
        Next
        Return If(host.MacroError Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Runs one macro as the host does. The caret or selection goes into the last document
    ''' opened; with --output, that document's text goes into the Output window's active pane
    ''' instead, and the Output window is the active window.
    ''' </summary>
    Public Function Run(ByVal args As String()) As Dte
        Dim globalsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VSHost", "globals.txt")
        Dim solutionFile As String = Nothing
        Dim files As New List(Of String)
        Dim place As Integer() = Nothing
        Dim toOutput = False
        Dim i = 2
        While i < args.Length
            Select Case args(i)
                Case "--solution" : i += 1 : solutionFile = args(i)
                Case "--open" : i += 1 : files.Add(args(i))
                Case "--caret", "--select" : i += 1 : place = args(i).Split(","c).Select(AddressOf Integer.Parse).ToArray()
                Case "--output" : toOutput = True
                Case "--globals" : i += 1 : globalsFile = args(i)
                Case Else : Throw New ArgumentException(Usage)
            End Select
            i += 1
        End While

        Dim host As New Dte(globalsFile)
        If solutionFile IsNot Nothing Then host.Solution.Open(solutionFile)
        For Each f In files
            host.Open(f)
        Next
        Dim sel = If(host.ActiveDocument Is Nothing, Nothing, host.ActiveDocument.Selection)
        If toOutput Then
            Dim pane = host.OutputWindow.ActivePane
            pane.OutputString(sel.Buffer.Text)
            host.ActiveDocument.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
            host.OutputWindow.Window.Activate()
            sel = pane.TextDocument.Selection
        End If
        If place IsNot Nothing Then
            If place.Length = 2 Then place = {place(0), place(1), place(0), place(1)}
            sel.SelectRange(sel.Buffer.OffsetOf(place(0), place(1)), sel.Buffer.OffsetOf(place(2), place(3)))
        End If

        Dim app = Assembly.LoadFrom(args(0))
        Dim startup As Object = app.CreateInstance("JalbeNix._Startup")
        startup.SetSite(New Site(host))
        startup.SetTitle("Visual Studio stand-in")
        startup.PushVBHostIntoLibrary()
        startup.Startup()
        Dim dot = args(1).LastIndexOf("."c)
        Try
            app.GetType(args(1).Substring(0, dot), True).GetMethod(args(1).Substring(dot + 1)).Invoke(Nothing, Nothing)
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        Catch ex As TargetInvocationException
            If TypeOf ex.InnerException Is ThreadAbortException Then
                Thread.ResetAbort()
            Else
                host.MacroError = ex.InnerException
                Console.Error.WriteLine("Macro " & args(1) & " failed: " & ex.InnerException.ToString())
            End If
        End Try
        startup.Shutdown()
        host.SaveChanged()
        Return host
    End Function
End Module

End Namespace
