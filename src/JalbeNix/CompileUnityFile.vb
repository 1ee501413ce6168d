' Compiles the active source file through the unity .cpp file that includes it, when the project
' has one. The active document's name, prefixed with "/", is searched for recursively through the
' containing project's items. Each .cpp item whose name contains "_unity" is read, and the ByRef
' unity_filename carries a hit back. A hit is opened, compiled and closed again, so it must be the
' active document for Compile and Close; with no hit the active document itself is compiled. Any
' exception along the way ends in a single message box.
Imports EnvDTE
Namespace JalbeNix

    Public Module CompileUnityFile
        Sub CompileUnityFile()
            Try
                ' The slash makes a match need a path separator before the name: for "foo.cpp" the
                ' text "src/foo.cpp" matches, while "barfoo.cpp" and a bare "foo.cpp" do not.
                Dim find As String = "/" & _ApplicationObjects.DTE.ActiveDocument.Name
                _ApplicationObjects.DTE.ActiveDocument.Activate()

                ' Empty means no unity file was found; the search writes it only on a hit.
                Dim unity_filename As String = ""

                ' Set the Output window as the active window.
                _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()

                NavigateProject(_ApplicationObjects.DTE.ActiveDocument.ProjectItem.ContainingProject, find, unity_filename)

                If unity_filename = "" Then
                    Compile()
                Else
                    ' Compile and the Close below both act on the active document, so they target
                    ' the unity file opened here, not the original one.
                    _ApplicationObjects.DTE.ItemOperations.OpenFile(unity_filename, EnvDTE.Constants.vsViewKindPrimary)
                    Compile()
                    ' Unsaved edits to the unity file prompt the user before it closes.
                    _ApplicationObjects.DTE.ActiveDocument.Close(vsSaveChanges.vsSaveChangesPrompt)
                End If
            Catch ex As Exception
                MsgBox("Macro CompileUnityFile has failed - speak to your tools dept.")
            End Try
        End Sub
        Private Sub Compile()
            Try
                ' A compile request while a build is running throws; the catch reports that case
                ' in the Build pane, and any other failure goes on to the caller's message box.
                _ApplicationObjects.DTE.ExecuteCommand("Build.Compile")
            Catch ex As Exception When _ApplicationObjects.DTE.Solution.SolutionBuild.BuildState = vsBuildState.vsBuildStateInProgress
                Dim win As Window = _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                Dim outWindow As OutputWindow = CType(win.Object, OutputWindow)
                Dim buildPane As OutputWindowPane = outWindow.OutputWindowPanes.Item("Build")

                buildPane.Activate()
                buildPane.OutputString(vbCrLf)
                buildPane.OutputString("    ********************************************************************************************" & vbCrLf)
                buildPane.OutputString("    ** CompileUnityFile : Warning : Build is already running - Build.Compile request ignored. **" & vbCrLf)
                buildPane.OutputString("    ********************************************************************************************" & vbCrLf)
                buildPane.OutputString(vbCrLf)
            End Try
        End Sub

        Private Sub NavigateProject(ByVal objProject As EnvDTE.Project, ByVal find As String, ByRef unity_filename As String)
            NavigateProjectItems(objProject.ProjectItems, find, unity_filename)
        End Sub

        Private Sub NavigateProjectItems(ByVal projectItems As ProjectItems, ByVal find As String, ByRef unity_filename As String)
            ' Navigate the project items collection.
            Dim objProjectItem As ProjectItem
            Dim objProjectItems As ProjectItems
            For Each objProjectItem In projectItems
                ' Only items whose names contain "_unity" are read, but the search descends into
                ' every folder and filter, whatever its name.
                If objProjectItem.Name.ToLower().Contains("_unity") Then
                    If objProjectItem.Name.ToLower().Contains("_unity") And objProjectItem.Name.ToLower().Contains(".cpp") Then
                        ' FileNames(0) is the item's first path on disk, which the reader opens.
                        Dim filename As String = objProjectItem.FileNames(0)
                        Dim sr As IO.StreamReader = New IO.StreamReader(filename)
                        Dim data = sr.ReadToEnd()
                        ' A plain, case-sensitive substring test on the whole file text.
                        If data.Contains(find) Then
                            sr.Close()
                            unity_filename = filename
                            Exit Sub
                        End If
                        sr.Close()
                    End If
                End If
                ' Children are searched after the item itself, so the walk is depth-first in
                ' collection order.
                objProjectItems = objProjectItem.ProjectItems
                If objProjectItems IsNot Nothing Then
                    NavigateProjectItems(objProjectItems, find, unity_filename)
                End If
            Next
        End Sub
    End Module
End Namespace
