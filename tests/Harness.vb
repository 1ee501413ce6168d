Imports System.IO
Imports System.Windows.Forms

' The macros share the application object, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a macro through the stand-in host's start, on files made for the test, and answers the
''' message and input boxes it shows.
''' </summary>
Public Module Harness
    ''' <summary>Each box shown by the last run: its title, and the text its input box offered.</summary>
    Public ReadOnly Dialogs As New List(Of String)

    ''' <summary>A new folder holding the given files, name then text.</summary>
    Public Function MakeFolder(ByVal ParamArray nameThenText As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "macros." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For i = 0 To nameThenText.Length - 1 Step 2
            Dim file = Path.Combine(folder, nameThenText(i))
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, nameThenText(i + 1))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Runs the macro with the start's options. answers are taken in order, one a box: the text
    ''' typed into an input box, or the button clicked in a message box; past them, OK.
    ''' </summary>
    Public Function RunMacro(ByVal macro As String, ByVal answers As String(), ByVal ParamArray options As String()) As VsStandIn.Dte
        Dim pending As New Queue(Of String)(answers)
        Dim handled As New HashSet(Of Form)
        Dialogs.Clear()
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each box In Application.OpenForms.Cast(Of Form)().ToArray()
                    If Not handled.Add(box) Then Continue For
                    Dim answer = If(pending.Count > 0, pending.Dequeue(), "OK")
                    Dim input = box.Controls.OfType(Of TextBox)().FirstOrDefault()
                    Dialogs.Add(box.Text & If(input Is Nothing, "", ": " & input.Text))
                    If input IsNot Nothing Then
                        input.Text = answer
                        answer = "OK"
                    End If
                    Dim button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                    ' A box without the expected button is closed, so a broken job fails its asserts instead of hanging.
                    If button Is Nothing Then box.Close() Else button.PerformClick()
                Next
            End Sub
        timer.Start()
        Try
            Return VsStandIn.Start.Run({GetType(JalbeNix._Startup).Assembly.Location, macro}.Concat(options).ToArray())
        Finally
            timer.Stop()
        End Try
    End Function
End Module
