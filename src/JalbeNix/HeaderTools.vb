' Drives Visual Studio through the DTE automation object to check C++ projects one file at a time.
' It can compile each .cpp as it is, compile each header alone inside a temporary .cpp, try
' commenting out each #include of a header and keep the removals the header still compiles
' without, or list headers with no #ifndef. Every public routine takes the same path: it refuses
' to start while documents are open, clears and primes the two Solvitra output panes, and asks for
' a project id and an optional filename filter. It then marks the project's files in a 1-based
' validFile array, processes each marked file, and prints per-project and final summaries. Most
' helpers act on the active document, its selection or the IDE-wide Find object, so each step
' depends on the file the step before it opened or selected, and compile results are read back
' from the Build output pane after each compile.
Imports System.IO
Imports System.Text
Imports System.IO.File
Imports System.Text.RegularExpressions
Imports EnvDTE
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Windows.Forms


Namespace JalbeNix
Public Module HeaderTools
    ''' <summary>
    ''' Copies the full text of one file over another through the editor and the system clipboard
    ''' rather than the file system. It opens the source, selects everything, copies, and closes it.
    ''' It then opens the destination, selects everything, pastes over it and saves it to its own
    ''' path. Whatever the clipboard held before is replaced. HeaderIncludeZap uses it in both
    ''' directions: original header to temporary header before the include trials, and temporary
    ''' header back to the original on commit.
    ''' </summary>
    Private Function MyFileCopy(ByVal fullPathSrc As String, ByVal fullPathDst As String)
        ''Copy Current File
        _ApplicationObjects.DTE.ItemOperations.OpenFile(fullPathSrc, EnvDTE.Constants.vsViewKindPrimary)
        ' StartOfDocument followed by EndOfDocument(True) extends the selection from the top to
        ' the end, so Copy takes the whole file and not just the text at the caret.
        _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
        _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)
        _ApplicationObjects.DTE.ActiveDocument.Selection.Copy()
        ' Copying leaves the source unmodified, so the prompt option normally asks nothing. It
        ' would only ask if the source had unsaved edits from earlier.
        _ApplicationObjects.DTE.ActiveDocument.Close(vsSaveChanges.vsSaveChangesPrompt)
        ''Paste to File
        _ApplicationObjects.DTE.ItemOperations.OpenFile(fullPathDst, EnvDTE.Constants.vsViewKindPrimary)
        _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
        _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)
        ' Paste replaces the whole-document selection made on the two lines above, so the
        ' destination ends up holding exactly the source's text.
        _ApplicationObjects.DTE.ActiveDocument.Selection.Paste()
        ' Saving to fullPathDst writes the pasted text to disk. The document stays open, and the
        ' callers' CloseAll calls close it later.
        _ApplicationObjects.DTE.ActiveDocument.Save(fullPathDst)
    End Function
    ''' <summary>
    ''' Returns the output pane named "Solvitra Dump", creating it the first time it is asked for.
    ''' Later runs therefore reuse the same pane, and SetupPanes clears it.
    ''' </summary>
    Private Function GetSolvitraDumpPane() As EnvDTE.OutputWindowPane
        Dim window As EnvDTE.Window = _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)

        Dim outputWindow As EnvDTE.OutputWindow = window.Object
        Dim paneName As String = "Solvitra Dump"

        ' OutputWindowPanes.Item throws when no pane has that name. The Catch turns that case into
        ' creating the pane, so the caller always gets a pane back.
        Try
            Return outputWindow.OutputWindowPanes.Item(paneName)
        Catch ex As System.Exception
            Return outputWindow.OutputWindowPanes.Add(paneName)
        End Try
    End Function
    ''' <summary>
    ''' Returns or creates the "Solvitra Report" pane in the same way as the dump pane. Summaries
    ''' and file lists go here, and raw compiler output goes to the dump pane.
    ''' </summary>
    Private Function GetSolvitraReportPane() As EnvDTE.OutputWindowPane
        Dim window As EnvDTE.Window = _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)

        Dim outputWindow As EnvDTE.OutputWindow = window.Object
        Dim paneName As String = "Solvitra Report"

        Try
            Return outputWindow.OutputWindowPanes.Item(paneName)
        Catch ex As System.Exception
            Return outputWindow.OutputWindowPanes.Add(paneName)
        End Try
    End Function
    ''' <summary>
    ''' Finds the Output window pane named exactly "Build" by walking every pane. If no pane has
    ''' that name, the loop ends without a Return and the function returns Nothing. CompilerOutput
    ''' and HasCompiled then fail on their first use of the pane, and their callers' Try blocks
    ''' report that as an exception.
    ''' </summary>
    Private Function GetBuildPane() As EnvDTE.OutputWindowPane
        Dim window As EnvDTE.Window = _ApplicationObjects.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        Dim outputWindow As EnvDTE.OutputWindow = window.Object
        For Each pane As EnvDTE.OutputWindowPane In outputWindow.OutputWindowPanes

            If pane.Name = "Build" Then
                Return pane
            End If
        Next
    End Function

    ''' <summary>
    ''' Decides whether a file configuration is one to compile, by substring tests on its name. A
    ''' configuration excluded from build is rejected before any name test. Otherwise it passes when
    ''' its name holds "Beta" or "Final" together with exactly one of the platform markers "SN PS3"
    ''' or "360". With confirm set, the user can still veto it in a Yes/No box.
    ''' </summary>
    Private Function IsValidHConfiguration(ByRef vcFileConfig As VCFileConfiguration, ByVal confirm As Boolean) As Boolean
        If vcFileConfig.ExcludedFromBuild Then
            Return False
        End If
        Dim PS3beta As Boolean
        Dim PS3final As Boolean
        Dim beta360 As Boolean
        Dim final360 As Boolean

        ' Worked cases: "Final|SN PS3" sets PS3final, and "Beta|360" sets beta360. "Debug|SN PS3"
        ' sets none, and a name holding both "SN PS3" and "360" sets none, because each test
        ' excludes the other marker.
        PS3final = vcFileConfig.Name.Contains("SN PS3") And vcFileConfig.Name.Contains("Final") And Not vcFileConfig.Name.Contains("360")
        PS3beta = vcFileConfig.Name.Contains("SN PS3") And vcFileConfig.Name.Contains("Beta") And Not vcFileConfig.Name.Contains("360")
        beta360 = vcFileConfig.Name.Contains("360") And vcFileConfig.Name.Contains("Beta") And Not vcFileConfig.Name.Contains("PS3")
        final360 = vcFileConfig.Name.Contains("360") And vcFileConfig.Name.Contains("Final") And Not vcFileConfig.Name.Contains("PS3")

        ' Any one of the four flags is enough. A name that sets none of them returns False without
        ' asking the user, even when confirm is True.
        If PS3beta Or beta360 Or PS3final Or final360 Then
            If confirm Then
                Dim Result As MsgBoxResult = MsgBox(vcFileConfig.Name & " ?", MsgBoxStyle.YesNo)
                If Result = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts a path as a header to process. The path is lowercased, so the filter and extension
    ''' tests are case-insensitive. When fileFilter is on, the path must contain the filter text.
    ''' The path must end in ".h" and must not contain "pch" anywhere. confirm adds a Yes/No prompt
    ''' for each accepted path.
    ''' </summary>
    Private Function IsValidHFile(ByVal str As String, ByVal confirm As Boolean, ByVal fileFilter As Boolean, ByVal fileFilterString As String) As Boolean
        str = str.ToLower
        fileFilterString = fileFilterString.ToLower

        If fileFilter = True And str.Contains(fileFilterString) = False Then
            Return False
        End If

        ' The "pch" test also looks at the whole path, so a header in a directory whose name
        ' contains "pch" is rejected as well as a precompiled-header file.
        If str.EndsWith(".h") And str.Contains("pch") = False Then
            If confirm Then
                Dim Result As MsgBoxResult = MsgBox(str & " ?", MsgBoxStyle.YesNo)
                If Result = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same filter and confirm rules as IsValidHFile, but it accepts paths ending in ".cpp" and has
    ''' no "pch" exclusion. FileCompiler uses it to pick the source files it compiles.
    ''' </summary>
    Private Function IsValidFile(ByVal str As String, ByVal confirm As Boolean, ByVal fileFilter As Boolean, ByVal fileFilterString As String) As Boolean
        str = str.ToLower
        fileFilterString = fileFilterString.ToLower

        If fileFilter = True And str.Contains(fileFilterString) = False Then
            Return False
        End If

        If str.EndsWith(".cpp") Then
            If confirm Then
                Dim Result As MsgBoxResult = MsgBox(str & " ?", MsgBoxStyle.YesNo)
                If Result = MsgBoxResult.No Then
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the full text of the Build pane. It selects all of the pane's text document and
    ''' reads the selection, which leaves that pane's selection changed. Compile routines call it
    ''' right after a compile to copy the build log into the dump pane.
    ''' </summary>
    Private Function CompilerOutput() As String
        Dim buildPane As EnvDTE.OutputWindowPane = GetBuildPane()
        buildPane.TextDocument.Selection.SelectAll()
        Return buildPane.TextDocument.Selection.Text


    End Function
    ''' <summary>
    ''' Reports success by scanning the whole Build pane text for a "0 error(s)" count. It gives no
    ''' per-configuration detail; the callers call it right after each single compile and treat its
    ''' result as that compile's outcome.
    ''' </summary>
    Private Function HasCompiled() As Boolean
        Dim buildPane As EnvDTE.OutputWindowPane = GetBuildPane()
        buildPane.TextDocument.Selection.SelectAll()
        Dim Str As String
        Str = buildPane.TextDocument.Selection.Text
        ' The leading group requires the 0 to sit at the start of the text or after a non-digit.
        ' "- 0 error(s)" matches. "- 10 error(s)" does not, because its 0 follows the digit 1, and
        ' "- 3 error(s)" has no 0 before " error(s)".
        If Regex.IsMatch(Str, "(^|[^0-9])0 error\(s\)") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Always True, so in CompileFile the success test rests on HasCompiled alone.
    ''' </summary>
    Private Function FileCompiled() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Counts the #include lines in the current selection of the active document that are not
    ''' commented out with a leading "//". It appends each included name plus a space to str. The
    ''' search runs backwards from the end of the selection, so names are collected bottom to top.
    ''' The caller must select the region first; CompileFile selects the whole file.
    ''' </summary>
    Private Function CountIncludes(ByRef str As String) As Integer
        Dim lresult As vsFindResult = vsFindResult.vsFindResultFound
        Dim cnt As Integer = 0
        Dim foundAll As Boolean = False

        While Not foundAll
            _ApplicationObjects.DTE.Find.Action = EnvDTE.vsFindAction.vsFindActionFind
            _ApplicationObjects.DTE.Find.FindWhat = "#include"
            _ApplicationObjects.DTE.Find.Target = EnvDTE.vsFindTarget.vsFindTargetCurrentDocumentSelection
            _ApplicationObjects.DTE.Find.MatchCase = False
            _ApplicationObjects.DTE.Find.MatchWholeWord = True
            ' The Find object is IDE-wide state, so every option is set on every pass. Backwards
            ' with a selection target means each Execute finds the last remaining #include above
            ' the previous one.
            _ApplicationObjects.DTE.Find.Backwards = True
            _ApplicationObjects.DTE.Find.MatchInHiddenText = False
            _ApplicationObjects.DTE.Find.PatternSyntax = EnvDTE.vsFindPatternSyntax.vsFindPatternSyntaxLiteral

            ' On a match, the caret and selection move to the found text inside the active
            ' document.
            lresult = _ApplicationObjects.DTE.Find.Execute()

            If lresult = vsFindResult.vsFindResultNotFound Then
                foundAll = True
            Else
                ' These two calls select the whole match line, from its start to its end, without
                ' the line break. The full line text can then be read and parsed.
                _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfLine()
                _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfLine(True)


                Dim selection As String
                Dim pos As Integer

                selection = _ApplicationObjects.DTE.ActiveDocument.Selection.Text
                ' Leading blanks are dropped before the comment test. Because of this, "    //
                ' #include" still counts as commented out, while a line with text before a
                ' trailing "//" does not.
                selection = LTrim(selection)
                Dim str2 As String = selection
                selection = Left(selection, 2)

                If selection = "//" Then
                    'Do nothing - because its commented out.
                Else
                    pos = str2.IndexOf("""")  'returns -1 if doesn't exist.
                    If pos < 0 Then
                        pos = str2.IndexOf("<")
                    End If
                    ' The name starts at the first double quote or, failing that, the first '<'.
                    ' Example: "#include <vector>" has no quote, so pos is the index of '<' and
                    ' str2 becomes "<vector>". If neither character is present, pos stays -1 and
                    ' the whole trimmed line is kept.
                    If pos > 0 Then
                        str2 = str2.Substring(pos)
                    End If
                    ' These three trims strip quote and angle characters from both ends. So
                    ' "\"foo/bar.h\"" becomes foo/bar.h, and "<vector>" becomes vector.
                    str2 = str2.Trim(""""c)
                    str2 = str2.Trim("<"c)
                    str2 = str2.Trim(">"c)

                    str = str & str2 & " "
                    cnt = cnt + 1
                End If

                _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfLine()
                ' An include on the first line leaves no line above to search.
                foundAll = (_ApplicationObjects.DTE.ActiveDocument.Selection.ActivePoint.Line = 1)
                ' CharLeft moves the caret from the start of the match line to the end of the line
                ' above. StartOfDocument(True) then extends the selection up to the top, so the
                ' next backward search covers only lines above this match.
                _ApplicationObjects.DTE.ActiveDocument.Selection.CharLeft()
                _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument(True)
            End If
        End While
        Return cnt
    End Function

    ''' <summary>
    ''' Asks in an input box for a project id until it gets a usable answer, and returns it. An
    ''' empty answer returns 0, which the callers treat as all projects. Accepted ids run from 0 to
    ''' numProjects; the choice is logged to the report pane before returning.
    ''' </summary>
    Private Function SelectProject(ByVal projectsStr As String, ByVal numProjects As Integer, ByRef reportPane As EnvDTE.OutputWindowPane) As Integer
        Dim projectId As Integer
        Dim projectIdString As String
        Dim vcProj As VCProject

        projectId = 0

        While 1
            ' The Visual Basic InputBox returns an empty string on Cancel as well as on an empty
            ' entry, so cancelling also selects all projects.
            projectIdString = InputBox(projectsStr, "Select Project Id", "")

            If projectIdString = "" Then
                Return 0
            End If

            projectId = -1
            Try
                ' A non-numeric entry makes Convert.ToInt32 throw. After the message, projectId
                ' stays -1, which fails the range test below, so the prompt is shown again.
                projectId = System.Convert.ToInt32(projectIdString)
            Catch ex As Exception
                MsgBox("Enter the numeric Id.")
            End Try

            If projectIdString <> "" Then


                ' Numbers outside 0..numProjects, negatives included, fall through without a
                ' message and the prompt repeats.
                If projectId >= 0 And projectId <= numProjects Then
                    Dim projectName As String = ""

                    ' Id 0 has no project behind it, so only ids 1 and up look up a name.
                    ' Solution.Projects.Item is 1-based.
                    If projectId > 0 Then
                        vcProj = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                        projectName = vcProj.Name
                    End If

                    reportPane.OutputString(vbCr + "User chose project " + projectId.ToString + " " + projectName + vbCr + vbCr)

                    Return projectId
                End If

            Else
                Return 0
            End If
        End While
    End Function

    ''' <summary>
    ''' Creates a new C++ file named by dummyStr in the project directory of the chosen project, or
    ''' of every project when processAll is set, and makes sure the project contains it. The VCFile
    ''' it obtains is kept only in a local variable.
    ''' </summary>
    Private Function PreAddDummyfiles(ByVal numProjects As Integer, ByVal processAll As Boolean, ByVal projectId As Integer, ByVal dummyStr As String)

        Dim i As Integer
        Dim vcProj As VCProject
        Dim vcFiles As IVCCollection
        Dim dummyvcFile As VCFile

        ' With processAll, projectId is reset to i on each pass, so the i = projectId test below
        ' holds for every project. Otherwise only the project whose index equals the given id is
        ' touched.
        For i = 1 To numProjects
            If processAll Then
                projectId = i
            End If

            If (i = projectId) Then
                vcProj = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                vcFiles = CType(vcProj.Files, IVCCollection)

                ' The file path is the project directory string joined directly with dummyStr.
                ' NewFile opens the new file as the active document, and the following Save writes
                ' it to disk before it is added to the project.
                _ApplicationObjects.DTE.ItemOperations.NewFile("Visual C++\C++ File (.cpp)", vcProj.ProjectDirectory + dummyStr, EnvDTE.Constants.vsViewKindPrimary)
                _ApplicationObjects.DTE.ActiveDocument.Save()


                ' If the project cannot add the file, it is looked up in the project's Files
                ' collection instead, so either way the project ends up listing it.
                If vcProj.CanAddFile(dummyStr) Then
                    dummyvcFile = CType(vcProj.AddFile(dummyStr), VCFile)
                Else
                    dummyvcFile = CType(vcFiles.Item(dummyStr), VCFile)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Marks in validFile(1..Count) which of the project's files are headers to process, and adds
    ''' one to countHdrs for each. It returns countHdrs as well. validFile must have an upper bound
    ''' of at least vcFiles.Count, because IVCCollection items run from 1. Each slot is overwritten,
    ''' so stale values from earlier use do not survive.
    ''' </summary>
    Private Function DetermineValidHeaderFiles(ByRef vcFiles As IVCCollection, ByRef validFile() As Boolean, ByVal filefilter As Boolean, ByVal fileFilterString As String, ByRef countHdrs As Integer, ByVal fileFilterStrings() As String)
        Dim i As Integer
        Dim j As Integer
        Dim vcFile As VCFile

        'Determine valid header files to process
        For i = 1 To vcFiles.Count
            vcFile = CType(vcFiles.Item(i), VCFile)
            validFile(i) = False

            ' With the filter off, fileFilterStrings is not read at all, which matters because
            ' DoFileFilter leaves it as Nothing in that case.
            If filefilter Then
                ' An empty token array means DoFileFilter kept no token, so the whole filter text
                ' is used as one substring instead.
                If fileFilterStrings.Length <= 0 Then
                    If IsValidHFile(vcFile.FullPath, False, filefilter, fileFilterString) = True Then
                        validFile(i) = True
                        countHdrs = countHdrs + 1
                    End If
                Else
                    ' A file is accepted by the first token it matches. Exit For stops the token
                    ' loop there, so a path matching several tokens is counted only once.
                    For j = 0 To fileFilterStrings.Length - 1
                        If IsValidHFile(vcFile.FullPath, False, filefilter, fileFilterStrings(j)) = True Then
                            validFile(i) = True
                            countHdrs = countHdrs + 1
                            Exit For
                        End If
                    Next
                End If
            Else
                If IsValidHFile(vcFile.FullPath, False, False, "") = True Then
                    validFile(i) = True
                    countHdrs = countHdrs + 1
                End If
            End If
        Next

        ' countHdrs is ByRef and also the return value. Because it is incremented rather than
        ' reset, the caller's starting value carries into both.
        Return countHdrs
    End Function
    ''' <summary>
    ''' Lists the names of the marked files in the dump pane as a grid. Each name is padded to a
    ''' fixed column and a line break follows every fileDisplayWidth-th listed name. Unmarked files
    ''' take no column, so the grid has no gaps.
    ''' </summary>
    Private Function DisplayHeaders(ByRef vcFiles As IVCCollection, ByRef validFile() As Boolean, ByRef dumpPane As EnvDTE.OutputWindowPane, ByVal fileSpacing As Integer, ByVal fileDisplayWidth As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim cnt As Integer = 0
        Dim vcFile As VCFile

        For i = 1 To vcFiles.Count
            vcFile = CType(vcFiles.Item(i), VCFile)

            If validFile(i) = True Then
                cnt = cnt + 1

                dumpPane.OutputString(vcFile.Name)
                ' The loop pads from the name's length up to fileSpacing inclusive. With
                ' fileSpacing 30, "a.h" (length 3) gets 28 spaces and fills 31 characters. A name
                ' of 31 or more characters gets no padding, so it runs straight into the next
                ' name.
                For j = vcFile.Name.Length To fileSpacing
                    dumpPane.OutputString(" ")
                Next

                ' cnt counts only listed names, so with fileDisplayWidth 4 a break comes after the
                ' 4th, 8th and further names. A final partial row has no break of its own.
                If cnt Mod fileDisplayWidth = 0 Then
                    dumpPane.OutputString(vbCr)
                End If
            End If
        Next

    End Function




    ''' <summary>
    ''' Prints a project's results after its files have been processed. It writes a grid of failed
    ''' files, a grid of compiled files and a list of compile times, each only if its flag is set,
    ''' to the report pane. It then writes the saved compiler output of every failed file to the
    ''' dump pane. All arrays are read at indices 1..vcFiles.Count and must be at least that long.
    ''' numFailed and ok only label the section headings; they are not recounted here.
    ''' </summary>
    Private Function DisplayReport(ByRef vcFiles As IVCCollection, ByRef validFile() As Boolean, ByVal showCompileFailed As Boolean, ByVal showCompileOK As Boolean, ByVal showCompileTimes As Boolean, ByRef reportPane As EnvDTE.OutputWindowPane, ByRef dumpPane As EnvDTE.OutputWindowPane, ByVal dividerStr As String, ByVal numFailed As Integer, ByVal compileOK() As Boolean, ByVal fileSpacing As Integer, ByVal fileDisplayWidth As Integer, ByVal ok As Integer, ByVal compileTime() As Double, ByRef errors() As String)


        Dim i As Integer
        Dim j As Integer
        Dim cnt As Integer = 0
        Dim vcFile As VCFile
        Dim vcFile1 As VCFile

        ' "Failed" here means marked valid with compileOK False. This includes files whose compile
        ' threw before setting compileOK, so the grid can list more names than numFailed says.
        If showCompileFailed Then
            reportPane.OutputString(vbCr + vbCr + vbCr + "Compile Failed (" + numFailed.ToString + " Headers)" + vbCr + dividerStr + vbCr)
            cnt = 0
            For i = 1 To vcFiles.Count
                vcFile = CType(vcFiles.Item(i), VCFile)
                ' Uses the same padding and line-break layout as DisplayHeaders, with cnt
                ' restarted for this section.
                If validFile(i) = True And compileOK(i) = False Then
                    cnt = cnt + 1

                    reportPane.OutputString(vcFile.Name)
                    For j = vcFile.Name.Length To fileSpacing
                        reportPane.OutputString(" ")
                    Next
                    If cnt Mod fileDisplayWidth = 0 Then
                        reportPane.OutputString(vbCr)
                    End If

                End If
            Next
        End If
        If showCompileOK Then
            reportPane.OutputString(vbCr + vbCr + vbCr + "Compile OK (" + ok.ToString + " Headers)" + vbCr + dividerStr + vbCr)
            cnt = 0
            For i = 1 To vcFiles.Count
                vcFile1 = CType(vcFiles.Item(i), VCFile)
                If validFile(i) = True And compileOK(i) = True Then
                    cnt = cnt + 1

                    reportPane.OutputString(vcFile1.Name)
                    For j = vcFile1.Name.Length To fileSpacing
                        reportPane.OutputString(" ")
                    Next

                    If cnt Mod fileDisplayWidth = 0 Then
                        reportPane.OutputString(vbCr)
                    End If

                End If
            Next
        End If

        If showCompileTimes Then
            reportPane.OutputString(vbCr + vbCr + vbCr + "Compile Times (Sorted in milliseconds)" + vbCr + dividerStr + vbCr)

            Dim dumped() As Boolean
            ' dumped marks which files have already been printed in the time list. It is sized
            ' like the other arrays, so index 0 is unused.
            ReDim dumped(vcFiles.Count)

            For i = 1 To vcFiles.Count
                dumped(i) = False
            Next

            ' Repeatedly picks the largest unprinted time, giving a descending list in O(n²). Only
            ' compiled headers with a time above 0 are printed, because maxTime starts at 0 and
            ' the test is strict. Failed headers are already excluded.
            For i = 1 To vcFiles.Count
                Dim maxTime As Double = 0
                Dim maxId As Integer = 0

                For j = 1 To vcFiles.Count
                    If validFile(j) = True And compileOK(j) = True And dumped(j) = False Then

                        If compileTime(j) > maxTime Then
                            maxTime = compileTime(j)
                            maxId = j
                        End If
                    End If
                Next

                ' maxId stays 0 once every remaining compiled file has been printed, so later
                ' outer passes print nothing. Among equal times the lowest index wins, because the
                ' test is a strict greater-than.
                If maxId <> 0 Then
                    Dim vcFile2 As VCFile
                    vcFile2 = CType(vcFiles.Item(maxId), VCFile)

                    reportPane.OutputString(compileTime(maxId).ToString + "       " + vcFile2.Name + vbCr)
                    dumped(maxId) = True
                End If
            Next


        End If

        ' This dump section is always written, whatever the show flags say. errors(i) holds the
        ' compiler output of the last failed configuration, as stored by CompileFile or
        ' CompileHeader.
        dumpPane.OutputString(vbCr + vbCr + vbCr + "Compiler Output For Failed Header Files" + vbCr + dividerStr + vbCr)
        For i = 1 To vcFiles.Count

            Dim vcFile2 As VCFile
            vcFile2 = CType(vcFiles.Item(i), VCFile)

            If validFile(i) = True And compileOK(i) = False Then
                dumpPane.OutputString(vbCr + vbCr + vbCr + dividerStr + vbCr + "**************" + vcFile2.FullPath + " Errors" + "**************" + vbCr + dividerStr + vbCr)
                dumpPane.OutputString(errors(i))
            End If
        Next
        reportPane.OutputString(vbCr + dividerStr + vbCr)
    End Function
    ''' <summary>
    ''' Fetches or creates both Solvitra panes and returns them through the ByRef parameters. It
    ''' clears them, brings the report pane to the front, and writes initString at the top of each,
    ''' so each run starts with empty panes under the same caption.
    ''' </summary>
    Private Function SetupPanes(ByRef dumpPane As EnvDTE.OutputWindowPane, ByRef reportPane As EnvDTE.OutputWindowPane, ByVal initString As String)
        dumpPane = GetSolvitraDumpPane()
        reportPane = GetSolvitraReportPane()

        dumpPane.Clear()
        reportPane.Clear()
        reportPane.Activate()

        reportPane.OutputString(initString)
        dumpPane.OutputString(initString)

    End Function
    ''' <summary>
    ''' Writes one summary block: reportStr, ok out of countHdrs compiled, the failure count, and
    ''' the total time. With showMsg it also shows the block in a message box titled appName. The
    ''' callers pass showMsg only for the final report, so per-project summaries stay in the pane.
    ''' </summary>
    Private Function PrintReport(ByVal reportStr As String, ByVal ok As Integer, ByVal countHdrs As Integer, ByVal numFailed As Integer, ByVal totalCompileTime As Double, ByVal reportPane As EnvDTE.OutputWindowPane, ByVal showMsg As Boolean, ByVal appName As String)

        Dim str As String
        Dim secs As Double

        str = vbCr + " " + reportStr + " : " + ok.ToString + "/" + countHdrs.ToString + " headers compiled." + "(" + numFailed.ToString + " Failed)" + vbCr
        ' The total is kept in milliseconds, so dividing by 1000 gives seconds. For example, 12345
        ' ms prints as 12.345 seconds.
        secs = totalCompileTime / 1000
        str = str + " Total compile time was " + secs.ToString + " seconds."

        reportPane.OutputString(str + vbCr)

        If showMsg Then
            MsgBox(str, MsgBoxStyle.OkOnly, appName)
        End If
    End Function

    ''' <summary>
    ''' Writes a banner around the project name: a row of '#', the line "# name #", and another row
    ''' of '#'. The last row has no line break, and the next output the callers write starts with
    ''' one.
    ''' </summary>
    Private Function DisplayProjectName(ByVal vcProj As VCProject, ByRef reportPane As EnvDTE.OutputWindowPane)
        Dim i As Integer

        ' The loop runs from 0 to Length + 3, so it writes Length + 4 characters, matching "# " +
        ' name + " #". For the name "Core" it writes 8 '#' above and below "# Core #".
        For i = 0 To vcProj.Name.Length + 3
            reportPane.OutputString("#")
        Next

        reportPane.OutputString(vbCr + "# " + vcProj.Name + " #" + vbCr)

        For i = 0 To vcProj.Name.Length + 3
            reportPane.OutputString("#")
        Next
    End Function

    ''' <summary>
    ''' Writes fn as a one-line .cpp file, opens it as the active document, and returns its VCFile
    ''' in vcProj. The file is added to the project, or looked up when the project cannot add it.
    ''' CompileHeader relies on the file being active afterwards, because AddInclude then writes
    ''' into the active document.
    ''' </summary>
    Private Function AddCppToProject(ByVal fn As String, ByVal vcProj As VCProject) As VCFile
        Dim vcFile As VCFile
        Dim vcFiles As IVCCollection

        Try
            ' A StreamWriter built from a path creates the file or overwrites an existing one. A
            ' failure here is only shown in two message boxes, and the project step below still
            ' runs.
            Dim sw As New StreamWriter(fn)
            sw.WriteLine("// File Created by AddCppToProject() macro")
            sw.Close()
            _ApplicationObjects.DTE.ItemOperations.OpenFile(fn, EnvDTE.Constants.vsViewKindPrimary)
        Catch ex As Exception
            MsgBox("AddCppToProject" + ex.ToString)
            MsgBox(fn)
        End Try

        vcFiles = CType(vcProj.Files, IVCCollection)
        ' When the file cannot be added, the code assumes it is already in the project and fetches
        ' it from the Files collection by the same path string.
        If vcProj.CanAddFile(fn) Then
            vcFile = CType(vcProj.AddFile(fn), VCFile)
        Else
            vcFile = CType(vcFiles.Item(fn), VCFile)
        End If

        Return vcFile

    End Function
    ''' <summary>
    ''' Same steps as AddCppToProject for a header path. The stub line it writes is soon replaced,
    ''' because HeaderIncludeZap copies the original header's text over it with MyFileCopy.
    ''' </summary>
    Private Function AddHFileToProject(ByVal fn As String, ByVal vcProj As VCProject) As VCFile
        Dim vcFile As VCFile
        Dim vcFiles As IVCCollection

        Try
            Dim sw As New StreamWriter(fn)
            sw.WriteLine("// File Created by AddHFileToProject() macro")
            sw.Close()
            _ApplicationObjects.DTE.ItemOperations.OpenFile(fn, EnvDTE.Constants.vsViewKindPrimary)
        Catch ex As Exception
            MsgBox("AddHFileToProject" + ex.ToString)
            MsgBox(fn)
        End Try

        vcFiles = CType(vcProj.Files, IVCCollection)
        If vcProj.CanAddFile(fn) Then
            vcFile = CType(vcProj.AddFile(fn), VCFile)
        Else
            vcFile = CType(vcFiles.Item(fn), VCFile)
        End If

        Return vcFile

    End Function

    ''' <summary>
    ''' Replaces the whole text of the active document with a single #include line for str and saves
    ''' it. It must follow AddCppToProject, which makes the temporary .cpp active.
    ''' </summary>
    Private Function AddInclude(ByVal str As String)
        _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument()
        _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument(True)
        ' Selecting from the end back to the start covers everything, so the stub comment
        ' disappears. For example, "C:\src\a.h" produces the single line #include "C:\src\a.h".
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = "#include """ + str + """" + vbCr
        _ApplicationObjects.DTE.ActiveDocument.Save()
    End Function

    ''' <summary>
    ''' Empties the active document by selecting all of it and replacing it with nothing. It does
    ''' not save, so the change lasts only while the document stays open.
    ''' </summary>
    Private Function EraseFile()
        _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument()
        _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument(True)
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = ""
    End Function

    ''' <summary>
    ''' Compiles one file configuration and returns the elapsed milliseconds measured by a Stopwatch
    ''' around the call. The time is whole milliseconds stored as a Double.
    ''' </summary>
    Private Function CompileFileConfig(ByVal vcFileConfig As VCFileConfiguration) As Double
        Dim t As Stopwatch = New Stopwatch
        Dim compileTime As Double
        Dim startTime As Double, endTime As Double

        t.Start()
        startTime = t.ElapsedMilliseconds
        ' The second argument asks Compile to wait for the build, so the elapsed time covers the
        ' whole compile. It also means the Build pane holds this compile's log when HasCompiled
        ' reads it next.
        vcFileConfig.Compile(True, True)
        endTime = t.ElapsedMilliseconds()


        ' startTime is read right after Start and is near 0. The difference is essentially
        ' endTime.
        compileTime = endTime - startTime

        Return compileTime
    End Function

    ''' <summary>
    ''' Tests whether a header compiles on its own. It creates a temporary .cpp next to the header
    ''' whose only line includes it, and compiles that .cpp in each qualifying configuration. The
    ''' temporary file is then erased, removed from the project and deleted. The result comes back
    ''' as the return value and through compileOK and required. ok or numFailed is incremented once
    ''' per call. compileTime, errors and totalCompileTime are updated through ByRef parameters.
    ''' </summary>
    Private Function CompileHeader(ByVal vcFile As VCFile, ByRef vcProj As VCProject, ByVal dummyStr As String, ByVal dumpPane As EnvDTE.OutputWindowPane, ByRef totalCompileTime As Integer, ByRef compileTime As Double, ByRef compileOK As Boolean, ByRef errors As String, ByRef required As Boolean, ByRef ok As Integer, ByRef numFailed As Integer) As Boolean
        required = True
        compileOK = False

        Dim vcFiles As IVCCollection
        Dim filename As String = vcFile.FullPath   'temporary filename to compile

        ' Temporary .cpp name: every '.' in the file's name becomes '_', and dummyStr is appended.
        ' Example: C:\src\a.h with dummyStr "HeaderCompiler.cpp" becomes
        ' C:\src\a_hHeaderCompiler.cpp.
        filename = Path.Combine(Path.GetDirectoryName(filename), Path.GetFileName(filename).Replace(".", "_"))
        filename = filename + dummyStr
        Dim vcFile1 As VCFile
        ' AddCppToProject leaves the new .cpp active, so AddInclude writes the include into it.
        ' Swapping these two calls would write into whatever document was active before.
        vcFile1 = AddCppToProject(filename, vcProj)
        AddInclude(vcFile.FullPath)  'Add the .h file into the cpp as an include.   

        ' The configurations come from the temporary .cpp, not from the header, because the .cpp
        ' is what gets compiled.
        vcFiles = CType(vcFile1.FileConfigurations, IVCCollection)

        Dim i As Integer
        For i = 1 To vcFiles.Count
            Dim vcFileConfig As VCFileConfiguration

            vcFileConfig = CType(vcFiles.Item(i), VCFileConfiguration)

            ' Only Beta or Final configurations of the PS3 or 360 platforms are compiled. If none
            ' qualify, nothing is compiled and the header counts as failed.
            If IsValidHConfiguration(vcFileConfig, False) = True Then
                dumpPane.OutputString(" " + vcFileConfig.Name + " ")
                Dim ct As Double = CompileFileConfig(vcFileConfig)
                ' compileTime is overwritten for each configuration. required turns False if any
                ' configuration fails and stays False for the rest of this call, and compileOK is
                ' True only while every configuration so far has compiled.
                If HasCompiled() Then
                    dumpPane.OutputString("     ok   " + ct.ToString + "ms")
                    dumpPane.OutputString(CompilerOutput())
                    totalCompileTime = totalCompileTime + ct
                    compileTime = ct
                    compileOK = required
                Else
                    dumpPane.OutputString(" *failed* ")
                    errors = CompilerOutput()
                    dumpPane.OutputString(errors)
                    required = False
                    compileTime = Double.NaN
                    compileOK = False
                End If
            End If

        Next
        ' Worked case with two qualifying configurations: if the first compiles and the second
        ' fails, compileOK ends False. If the first fails and the second compiles, the second sets
        ' compileOK = required, which is already False. So any failure, or no qualifying
        ' configuration at all, yields False.
        required = compileOK

        EraseFile()  'Erase the dummy cpp file
        vcFile1.Remove()   'Remove the dummy cpp file from the project.

        ' The name always ends with dummyStr. The Contains test therefore guards the delete, so
        ' only a path carrying the temporary suffix is removed and never the header itself.
        If File.Exists(filename) And filename.Contains(dummyStr) Then
            File.Delete(filename)   'Delete the dummy cpp file.
        End If

        ' The dump pane line ends with "ok" or "failed", matching the counter that was
        ' incremented.
        dumpPane.OutputString("...compiled ")
        If required Then
            ok = ok + 1
            dumpPane.OutputString("ok")
        Else
            numFailed = numFailed + 1
            dumpPane.OutputString("failed")
        End If

        Return required
    End Function


    ''' <summary>
    ''' Makes documentName the active document. It reuses an open document that has a window, or
    ''' otherwise opens the file as text and not read-only. Matching is by exact FullName string, so
    ''' a path that differs only in case or form opens a second copy.
    ''' </summary>
    Private Sub OpenDocument(ByRef documentName As String)
        Dim doc As Document, found As Boolean
        found = False
        For Each doc In _ApplicationObjects.DTE.Application.Documents
            ' A document with no window cannot be activated for editing, so it does not count as
            ' found.
            If doc.FullName = documentName And doc.Windows.Count > 0 Then
                doc.Activate()
                found = True
                Exit For
            End If
        Next
        If Not (found) Then
            _ApplicationObjects.DTE.Application.Documents.Open(documentName, "Text", False)
        End If
    End Sub


    ''' <summary>
    ''' Compiles a .cpp file as it is, in each Beta or Final configuration of the PS3 or 360
    ''' platforms, after listing its includes in the dump pane. Returns whether at least one
    ''' configuration was compiled and every one compiled, as compileOK tells too; compileTime and
    ''' errors hold the last configuration's result.
    ''' </summary>
    Private Function CompileFile(ByVal vcFile As VCFile, ByVal dumpPane As EnvDTE.OutputWindowPane, ByRef totalCompileTime As Double, ByRef compileTime As Double, ByRef compileOK As Boolean, ByRef errors As String, ByRef ok As Integer, ByRef numFailed As Integer) As Boolean
        Dim required As Boolean = True
        Dim includes As String = ""
        compileOK = False

        ' CountIncludes searches the active document's selection, so the whole file is selected.
        OpenDocument(vcFile.FullPath)
        _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
        _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)
        ' CountIncludes runs inside the string concatenation, so it fills includes before the
        ' string is built. The dump line reads, for example, "main.cpp (2 includes: b.h a.h )".
        dumpPane.OutputString(vbCr + vcFile.Name + " (" + CountIncludes(includes).ToString + " includes: " + includes + ")" + vbCr)

        Dim vcFileConfigs As IVCCollection = CType(vcFile.FileConfigurations, IVCCollection)
        Dim i As Integer
        For i = 1 To vcFileConfigs.Count
            Dim vcFileConfig As VCFileConfiguration = CType(vcFileConfigs.Item(i), VCFileConfiguration)

            If IsValidHConfiguration(vcFileConfig, False) = True Then
                dumpPane.OutputString(" " + vcFileConfig.Name + " ")
                Dim ct As Double = CompileFileConfig(vcFileConfig)
                ' Each configuration's result replaces compileTime, and only successful times are
                ' added to totalCompileTime. A failure stores the whole Build pane text in errors.
                If HasCompiled() And FileCompiled() Then
                    dumpPane.OutputString("     ok   " + ct.ToString + "ms")
                    dumpPane.OutputString(CompilerOutput())
                    totalCompileTime = totalCompileTime + ct
                    compileTime = ct
                    compileOK = required
                Else
                    dumpPane.OutputString(" *failed* ")
                    errors = CompilerOutput()
                    dumpPane.OutputString(errors)
                    required = False
                    compileTime = Double.NaN
                    compileOK = False
                End If
            End If
        Next
        ' As in CompileHeader, the file counts as compiled only when at least one configuration
        ' qualified and every qualifying configuration compiled.
        required = compileOK

        dumpPane.OutputString("...compiled ")
        If required Then
            ok = ok + 1
            dumpPane.OutputString("ok")
        Else
            numFailed = numFailed + 1
            dumpPane.OutputString("failed")
        End If

        Return required
    End Function

    ''' <summary>
    ''' Compiles the selected .cpp files of one project or of every project as they are, logs their
    ''' includes and build output to the dump pane, and reports failures and sorted compile times.
    ''' It asks the user, in order, to confirm, to pick a project, and to give a filter. Per-project
    ''' results are summed into a final report shown in a message box.
    ''' </summary>
    Public Sub FileCompiler()
        Dim appName As String = "FileCompiler"
        Dim fullAppName As String = "JalbeNix" + " - " + appName
        Dim reportPane As EnvDTE.OutputWindowPane
        Dim dumpPane As EnvDTE.OutputWindowPane

        Try

            ' The routine opens, edits and closes documents with CloseAll(vsSaveChangesNo).
            ' Starting only when nothing is open keeps the user's unsaved edits out of those
            ' calls.
            If (_ApplicationObjects.DTE.Documents.Count > 0) Then
                MsgBox("Close all open documents manually, this tool will now exit.", MsgBoxStyle.Information, fullAppName)
                Exit Sub
            End If

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesYes)

            Dim macroNetInfo As String = "Purpose : " + vbCr + _
               "      - Compiles .cpp files in C++ project(s), each as it is, and times them." + vbCr + _
               "Usage:    " + vbCr + _
               "      - .cpp files that don't compile are displayed in the Solvitra Report Output Window, with their compile times." + vbCr + _
               "      - Goto the Solvitra Dump output window to get detailed error messages and the includes of each file."

            Dim divider As String = "=============================================================================================================================="
            Dim space As String = "                                                                     "
            Dim version As Single = 1.0
            Dim fileSpacing As Integer = 30
            Dim fileDisplayWidth As Integer = 4
            Dim captionInfoString As String = fullAppName + " v" + version.ToString

            Dim selection As MsgBoxResult = MsgBox(macroNetInfo, MsgBoxStyle.OkCancel, captionInfoString)
            If selection = MsgBoxResult.Cancel Then Exit Sub

            ' Every project in the solution counts here. Ids in the list and in the loop below are
            ' Solution.Projects.Item indexes starting at 1.
            Dim numProjects As Integer = _ApplicationObjects.DTE.Solution.Projects.Count

            Dim fileFilter As Boolean
            Dim fileFilterString As String
            Dim fileFilterStrings() As String
            Dim projectId As Integer = 0
            Dim totalOK As Integer = 0
            Dim totalNumCompileFailures As Integer = 0
            Dim totalFileCount As Integer = 0
            Dim totalCompileTime As Double = 0
            ' The list shown in the project prompt starts with id 0 for all projects. ShowProjList
            ' appends one line per C++ project, each padded with the space string.
            Dim userProjectList As String = "0 All projects" + space + vbCr
            Dim processAllBySpacingTrick As Boolean = False

            Dim showCompileFailures As Boolean = True
            Dim showCompileOK As Boolean = False
            Dim showCompileTimes As Boolean = True
            Dim showProjList As Boolean = True
            SetupPanes(dumpPane, reportPane, captionInfoString + vbCr + divider + vbCr)

            reportPane.OutputString("This Solution " + _ApplicationObjects.DTE.Solution.FullName + " has " + numProjects.ToString + " projects" + vbCr)

            HeaderTools.ShowProjList(showProjList, numProjects, space, userProjectList)
            ' A return of 0, from an empty entry, Cancel or typing 0, turns on processing of every
            ' project.
            projectId = SelectProject(userProjectList, numProjects, reportPane)
            If 0 = projectId Then
                processAllBySpacingTrick = True
            End If

            reportPane.OutputString(userProjectList)

            ' DoFileFilter fills all three filter variables through ByRef. fileFilterStrings stays
            ' Nothing when no filter is given.
            DoFileFilter(fileFilterString, fileFilter, fileFilterStrings, reportPane, space)

            Dim i As Integer

            ' With processAllBySpacingTrick set, projectId follows i so every project is
            ' processed. Otherwise only the project whose index equals projectId is processed.
            For i = 1 To numProjects
                If processAllBySpacingTrick Then
                    projectId = i
                End If

                If (i = projectId) Then
                    Dim vcProj As VCProject = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                    Dim vcFiles As IVCCollection = CType(vcProj.Files, IVCCollection)
                    Dim vcFile As VCFile
                    Dim j As Integer
                    Dim fileCount As Integer = 0
                    Dim totalProjCompileTime As Double = 0
                    Dim projNumCompileOK As Integer = 0
                    Dim projNumCompileFailures As Integer = 0
                    ' Arrays dimensioned with vcFiles.Count have that upper bound, so indices
                    ' 1..Count match the 1-based file collection and index 0 is unused. New
                    ' Boolean arrays start False, and the OR loop below relies on that.
                    Dim validFile(vcFiles.Count) As Boolean
                    Dim compileOK(vcFiles.Count) As Boolean
                    Dim compileTime(vcFiles.Count) As Double
                    Dim errors(vcFiles.Count) As String

                    DisplayProjectName(vcProj, reportPane)
                    ' The .cpp files passing the filter, as DetermineValidHeaderFiles selects headers:
                    ' with the filter on, a file matching any of its tokens.
                    For j = 1 To vcFiles.Count
                        vcFile = CType(vcFiles.Item(j), VCFile)
                        If fileFilter Then
                            ' When DoFileFilter kept no token, this loop has nothing to OR in and
                            ' selects no .cpp file. DetermineValidHeaderFiles falls back to the
                            ' whole filter text in that case instead.
                            For Each filterString As String In fileFilterStrings
                                validFile(j) = validFile(j) Or IsValidFile(vcFile.FullPath, False, fileFilter, filterString)
                            Next
                        Else
                            validFile(j) = IsValidFile(vcFile.FullPath, False, False, "")
                        End If
                        If validFile(j) Then
                            fileCount = fileCount + 1
                        End If
                    Next
                    reportPane.OutputString(vbCr + fileCount.ToString + " .cpp files are to be processed" + vbCr)
                    ' DisplayHeaders lists whatever validFile marks, so here it shows the selected
                    ' .cpp names in the dump pane.
                    DisplayHeaders(vcFiles, validFile, dumpPane, fileSpacing, fileDisplayWidth)
                    dumpPane.OutputString(vbCr + divider + vbCr)

                    For j = 1 To vcFiles.Count
                        ' All documents are closed without saving before each file. OpenDocument
                        ' and CountIncludes then start from that file alone, and edits from
                        ' earlier steps are discarded.
                        _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                        vcFile = CType(vcFiles.Item(j), VCFile)
                        Try
                            If validFile(j) Then
                                ' Array elements passed ByRef receive this file's time, result and
                                ' error text. The two project counters and the project time
                                ' accumulate across files.
                                CompileFile(vcFile, dumpPane, totalProjCompileTime, compileTime(j), compileOK(j), errors(j), projNumCompileOK, projNumCompileFailures)
                            End If
                        Catch ex As System.Exception
                            ' An exception is reported and the loop goes on to the next file. That
                            ' file keeps compileOK False, so the report lists it as failed even
                            ' though neither counter moved.
                            MsgBox("Skippable visual studio issue I think - it can't handle too many compilations running for some reason I have yet to understand." + ex.Message)
                        End Try
                    Next

                    ' The report pane shows this project's failed list and time list, and the dump
                    ' pane gets the error text of each failed file.
                    DisplayReport(vcFiles, validFile, showCompileFailures, showCompileOK, showCompileTimes, reportPane, dumpPane, divider, projNumCompileFailures, compileOK, fileSpacing, fileDisplayWidth, projNumCompileOK, compileTime, errors)

                    totalOK = totalOK + projNumCompileOK
                    totalNumCompileFailures = totalNumCompileFailures + projNumCompileFailures
                    totalFileCount = totalFileCount + fileCount
                    totalCompileTime = totalCompileTime + totalProjCompileTime

                    ' fileCount is the number of selected .cpp files, so the line reads
                    ' "ok/selected compiled" for this project.
                    PrintReport("PROJECT REPORT (" + vcProj.Name + ")", projNumCompileOK, fileCount, projNumCompileFailures, totalProjCompileTime, reportPane, False, fullAppName)
                End If
            Next

            reportPane.OutputString(vbCr + divider + vbCr)
            ' Only this final summary also pops up a message box.
            PrintReport("FINAL REPORT", totalOK, totalFileCount, totalNumCompileFailures, totalCompileTime, reportPane, True, fullAppName)
            reportPane.OutputString(vbCr + "======================= END OF " + fullAppName + " =============================" + vbCr)
            reportPane.Activate()

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Information, fullAppName)
        End Try
    End Sub

    ''' <summary>
    ''' Shows each code element of the active document's file code model in its own message box,
    ''' walking namespaces, types and functions depth first. Any failure, such as no active document
    ''' or no code model, is shown in a message box instead.
    ''' </summary>
    Public Sub ShowFileCodeModel()
        Try
            ShowCodeElements(_ApplicationObjects.DTE.ActiveDocument.ProjectItem.FileCodeModel.CodeElements)
        Catch e As Exception
            MessageBox.Show(e.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' A Nothing collection is skipped, which ends the recursion for elements without members or
    ''' parameters.
    ''' </summary>
    Private Sub ShowCodeElements(ByVal colCodeElements As CodeElements)
        Dim objCodeElement As CodeElement
        If Not colCodeElements Is Nothing Then
            For Each objCodeElement In colCodeElements
                ShowCodeElement(objCodeElement)
            Next
        End If
    End Sub
    Private Sub ShowCodeElement(ByVal objCodeElement As CodeElement)
        ' A failure to read an element's name or kind is ignored, so the element's children are
        ' still visited.
        Try
            MessageBox.Show(objCodeElement.FullName & " (Kind: " & objCodeElement.Kind.ToString & ")")
        Catch ex As Exception
        End Try
        ' Namespaces and types recurse into their Members, and functions into their Parameters.
        ' Every other kind of element is a leaf.
        If TypeOf objCodeElement Is CodeNamespace Then
            Dim objCodeNamespace As CodeNamespace
            objCodeNamespace = objCodeElement
            ShowCodeElements(objCodeNamespace.Members)
        ElseIf TypeOf objCodeElement Is CodeType Then
            Dim objCodeType As CodeType
            objCodeType = objCodeElement
            ShowCodeElements(objCodeType.Members)
        ElseIf TypeOf objCodeElement Is CodeFunction Then
            Dim objCodeFunction As CodeFunction
            objCodeFunction = objCodeElement
            ShowCodeElements(objCodeFunction.Parameters)
        End If
    End Sub

    ''' <summary>
    ''' Asks for an optional filter and returns it through ByRef parameters. The raw text goes in
    ''' fileFilterString, the on/off state in fileFilter, and the kept tokens in fileFilterStrings.
    ''' Each kept token is also echoed to the report pane.
    ''' </summary>
    Private Sub DoFileFilter(ByRef fileFilterString As String, ByRef fileFilter As Boolean, ByRef fileFilterStrings() As String, ByRef reportPane As EnvDTE.OutputWindowPane, ByVal space As String)
        ' Cancel in the Visual Basic InputBox returns an empty string, so cancelling means no
        ' filter.
        fileFilterString = InputBox("Enter Filenames To Target. (Optional) " + space + "      - Leave empty to process all." + space + "      - Case insensitive." + space + "      - No file extentsions required." + space + "      - Multiple files accepted.", "File Filter")
        ' Whitespace-only text is treated the same as empty and turns the filter off.
        fileFilter = (fileFilterString.Trim() <> "")
        If fileFilter Then
            Dim i As Integer
            Dim strings() As String
            Dim cnt As Integer = 0

            reportPane.OutputString(vbCr + "User chose file filter = """ + fileFilterString + """" + vbCr)
            ' Tokens are split on single spaces. Empty tokens from repeated spaces fail the Length
            ' test and are dropped. Example: "render  audio" yields "render" and "audio".
            ' fileFilterStrings stays Nothing when the filter is empty or blank. It is empty when no
            ' token is kept, as in "mesh<tab>audio"; DetermineValidHeaderFiles then matches the whole
            ' filter string.
            fileFilterStrings = New String() {}
            strings = fileFilterString.Split(" "c)
            For i = 0 To strings.Length - 1
                strings(i).Trim(" "c)
                ' Tokens come from splitting on single spaces, so they never contain a space.
                ' Those holding a tab are dropped, and the rest are kept.
                If strings(i).Length > 0 And Not (strings(i).Contains(" ") Or strings(i).Contains(vbTab)) Then
                    ReDim Preserve fileFilterStrings(cnt)
                    fileFilterStrings(cnt) = strings(i)
                    reportPane.OutputString(fileFilterStrings(cnt) & vbCr)
                    cnt = cnt + 1
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Appends "id name" lines for the solution's projects to projectsStr, each padded with space
    ''' and ending in a carriage return. A project whose Object cannot be cast to VCProject is
    ''' skipped, so ids in the list can have gaps. Each line still shows the project's real index,
    ''' which SelectProject then accepts.
    ''' </summary>
    Private Function ShowProjList(ByVal showList As Boolean, ByVal numProjects As Integer, ByVal space As String, ByRef projectsStr As String)
        Dim i As Integer

        If showList Then
            For i = 1 To numProjects
                Try
                    Dim vcProj As VCProject = CType(_ApplicationObjects.DTE.Solution.Projects.Item(i).Object, VCProject)
                    projectsStr = projectsStr + i.ToString + " " + vcProj.Name + space + vbCr
                Catch ex As Exception
                End Try
            Next
        End If
    End Function
    ''' <summary>
    ''' Checks whether each selected header compiles on its own by compiling it through a temporary
    ''' .cpp that only includes it. It also times each compile and reports failures, sorted times
    ''' and error text. The flow, prompts and totals match FileCompiler; only the file selection and
    ''' the compile step differ.
    ''' </summary>
    Public Sub HeaderCompiler()
        Dim appName As String = "HeaderCompiler"
        Dim fullAppName As String = "JalbeNix" + " - " + appName
        Dim reportPane As EnvDTE.OutputWindowPane
        Dim dumpPane As EnvDTE.OutputWindowPane

        Try

            ' CompileHeader opens and erases a temporary document, and documents are closed
            ' without saving between files. Starting with nothing open keeps the user's own edits
            ' out of that.
            If (_ApplicationObjects.DTE.Documents.Count > 0) Then
                MsgBox("Close all open documents manually, this tool will now exit.", MsgBoxStyle.Information, fullAppName)
                Exit Sub
            End If

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesYes)

            Dim macroNetInfo As String = "Purpose : " + vbCr + _
               "      - Compiles .h files in C++ project(s)." + vbCr + _
               "      - .h files are not normally compilable, so this tool compiles them in isolation to get stats about them." + vbCr + _
               "Usage:    " + vbCr + _
                "      - Any .h files that don't compile in their own right ( i.e. #included on their own in a new .cpp file ) are displayed in the Solvitra Report Output Window. " + vbCr + _
               "      - Alongside this verbose is also a ms accurate timing of how long the header file takes to compile ( too many #includes?, not enough forward referencing? ) " + vbCr + _
               "      - Goto the Solvitra Dump output window to get detailed error messages on files and double click to take you to the source" + vbCr + _
               "      - When fixing a .h file that does not compile, ATTEMPT TO USE FORWARD REFERENCES IN THE .h FILE BEFORE INCLUDING MORE .h FILES." + vbCr + _
               "      - To cancel a macro like this double click on the rotating cassete (bottom right of taskbar)." + vbCr + _
               "      - Any other stats required from .h files or issues see Jordan Pike. Thank-you for your assistance."

            Dim divider As String = "=============================================================================================================================="
            Dim space As String = "                                                                     "
            Dim version As Single = 1.2
            Dim fileSpacing As Integer = 30
            Dim fileDisplayWidth As Integer = 4
            Dim captionInfoString As String = fullAppName + " v" + version.ToString

            Dim selection As MsgBoxResult = MsgBox(macroNetInfo, MsgBoxStyle.OkCancel, captionInfoString)
            If selection = MsgBoxResult.Cancel Then Exit Sub

            Dim numProjects As Integer = _ApplicationObjects.DTE.Solution.Projects.Count

            ' dummyStr is the suffix CompileHeader appends to each temporary .cpp name. For
            ' example, a.h becomes a_hHeaderCompiler.cpp in the header's own directory.
            Dim dummyStr As String = appName + ".cpp"

            Dim fileFilter As Boolean
            Dim fileFilterString As String
            Dim fileFilterStrings() As String
            Dim projectId As Integer = 0
            Dim totalOK As Integer = 0
            Dim totalNumCompileFailures As Integer = 0
            Dim totalHeaderCount As Integer = 0
            Dim totalCompileTime As Double = 0
            Dim projectsStr As String = ""
            Dim userProjectList As String = "0 All projects" + space + vbCr
            Dim processAllBySpacingTrick As Boolean = False

            Dim showCompileFailures As Boolean = True
            Dim showCompileOK As Boolean = False
            Dim showCompileTimes As Boolean = True
            Dim showProjList As Boolean = True
            SetupPanes(dumpPane, reportPane, captionInfoString + vbCr + divider + vbCr)

            reportPane.OutputString("This Solution " + _ApplicationObjects.DTE.Solution.FullName + " has " + numProjects.ToString + " projects" + vbCr)

            HeaderTools.ShowProjList(showProjList, numProjects, space, userProjectList)
            projectId = SelectProject(userProjectList, numProjects, reportPane)
            If 0 = projectId Then
                processAllBySpacingTrick = True
            End If

            reportPane.OutputString(userProjectList)

            DoFileFilter(fileFilterString, fileFilter, fileFilterStrings, reportPane, space)

            Dim i As Integer

            For i = 1 To numProjects
                If processAllBySpacingTrick Then
                    projectId = i
                End If

                If (i = projectId) Then
                    Dim compileOK() As Boolean
                    ' This 100-slot array is replaced a few lines down by one sized to the
                    ' project's file count, before any use.
                    ReDim compileOK(100)
                    Dim vcProj As VCProject = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                    Dim vcFiles As IVCCollection
                    Dim fileCount As Integer = 0
                    Dim vcFile As VCFile
                    Dim j As Integer
                    Dim countHdrs As Integer = 0
                    Dim totalProjCompileTime As Double = 0
                    Dim projNumCompileOK As Integer = 0
                    Dim projNumCompileFailures As Integer = 0
                    Dim k As Integer
                    Dim validFile() As Boolean
                    Dim required() As Boolean
                    Dim compileTime() As Double
                    Dim errors() As String
                    vcFiles = CType(vcProj.Files, IVCCollection)

                    ' All per-file arrays have upper bound vcFiles.Count, so they can be indexed
                    ' with the 1-based file positions. required starts True for every file, and
                    ' CompileHeader sets it again on each call.
                    ReDim required(vcFiles.Count)
                    ReDim validFile(vcFiles.Count)

                    For k = 1 To vcFiles.Count
                        required(k) = True
                    Next

                    ReDim compileOK(vcFiles.Count)
                    ReDim errors(vcFiles.Count)
                    ReDim compileTime(vcFiles.Count)
                    DisplayProjectName(vcProj, reportPane)
                    ' validFile() receives the header selection, and compileOK() later receives
                    ' each compile result through CompileHeader. fileCount is the counter passed
                    ' ByRef, so it ends equal to countHdrs.
                    countHdrs = CType(DetermineValidHeaderFiles(vcFiles, validFile, fileFilter, fileFilterString, fileCount, fileFilterStrings), Integer)
                    reportPane.OutputString(vbCr + countHdrs.ToString + " / " + fileCount.ToString + " header files are to be processed" + vbCr)
                    DisplayHeaders(vcFiles, validFile, dumpPane, fileSpacing, fileDisplayWidth)
                    dumpPane.OutputString(vbCr + divider + vbCr)

                    ' As in FileCompiler, open documents are discarded before each header, and an
                    ' exception skips to the next header. That header then keeps compileOK False
                    ' and shows in the failed list.
                    For j = 1 To vcFiles.Count
                        _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                        vcFile = CType(vcFiles.Item(j), VCFile)
                        Try
                            If validFile(j) Then
                                ' CompileHeader fills compileTime(j), compileOK(j), errors(j) and
                                ' required(j) for this header and moves the project counters.
                                CompileHeader(vcFile, vcProj, dummyStr, dumpPane, totalProjCompileTime, compileTime(j), compileOK(j), errors(j), required(j), projNumCompileOK, projNumCompileFailures)
                            End If
                        Catch ex As System.Exception
                            MsgBox("Skippable visual studio issue I think - it can't handle too many compilations running for some reason I have yet to understand." + ex.Message)
                        End Try
                    Next

                    ' The report lists headers that did not compile on their own, then successful
                    ' headers by falling compile time.
                    DisplayReport(vcFiles, validFile, showCompileFailures, showCompileOK, showCompileTimes, reportPane, dumpPane, divider, projNumCompileFailures, compileOK, fileSpacing, fileDisplayWidth, projNumCompileOK, compileTime, errors)

                    totalOK = totalOK + projNumCompileOK
                    totalNumCompileFailures = totalNumCompileFailures + projNumCompileFailures
                    totalHeaderCount = totalHeaderCount + fileCount
                    totalCompileTime = totalCompileTime + totalProjCompileTime

                    ' fileCount equals the number of selected headers, so this summary reads
                    ' "compiled/selected headers".
                    PrintReport("PROJECT REPORT (" + vcProj.Name + ")", projNumCompileOK, fileCount, projNumCompileFailures, totalProjCompileTime, reportPane, False, fullAppName)
                End If
            Next

            reportPane.OutputString(vbCr + divider + vbCr)
            PrintReport("FINAL REPORT", totalOK, totalHeaderCount, totalNumCompileFailures, totalCompileTime, reportPane, True, fullAppName)
            reportPane.OutputString(vbCr + "======================= END OF " + fullAppName + " =============================" + vbCr)
            reportPane.Activate()

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Information, fullAppName)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one fixed line to one fixed .cpp path, replacing any existing file there. It does not
    ''' touch the project, the editor or the panes.
    ''' </summary>
    Public Sub AddCpp()
        Dim sw As New StreamWriter("X:\createdFile1.cpp")
        sw.WriteLine("Complete Bollocks")
        sw.Close()
    End Sub

    ''' <summary>
    ''' Finds #include lines that selected headers can do without. It first compiles each header
    ''' alone, then tests each of its includes one at a time in a temporary copy of the header. An
    ''' include whose removal still compiles stays commented out there; otherwise the removal is
    ''' undone. After confirmation, the edited copies are copied back over the originals. Temporary
    ''' headers and .cpp files are then deleted, and the removed includes are reported.
    ''' </summary>
    Public Sub HeaderIncludeZap()
        Dim appName As String = "HeaderIncludeZap"
        Dim fullAppName As String = "JalbeNix" + " - " + appName

        Try
            If (_ApplicationObjects.DTE.Documents.Count > 0) Then
                MsgBox("Close all open documents manually, this tool will now exit.", MsgBoxStyle.Information, fullAppName)
                Exit Sub
            End If

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesYes)

            ' The prompt greets the current Windows user by Environment.UserName before describing
            ' the routine.
            Dim macroNetInfo As String = " Hi " + Environment.UserName + vbCr + vbCr + _
                    "Purpose : " + vbCr + _
                    "      - Removes headers from .h files" + vbCr + _
                    "      - To cancel a macro like this double click on the rotating cassete (bottom right of taskbar)." + vbCr + _
                    "      - Any other stats required from .h files or issues see Jordan Pike. Thank-you for your assistance."
            Dim divider As String = "=============================================================================================================================="
            Dim space As String = "                                                                     "
            Dim version As Single = 1.3
            Dim fileDisplayWidth As Integer = 4
            Dim captionInfoString As String = fullAppName + " v" + version.ToString
            Dim Result As MsgBoxResult = MsgBox(macroNetInfo, MsgBoxStyle.OkCancel, captionInfoString)

            If Result = MsgBoxResult.Cancel Then
                Exit Sub
            End If

            Dim numProjects As Integer = _ApplicationObjects.DTE.Solution.Projects.Count
            Dim fileSpacing As Integer = 30
            Dim dummyStr As String = appName + ".cpp"
            Dim hDummyStr As String
            Dim i As Integer
            Dim fileFilterString As String
            Dim fileFilterStrings() As String
            Dim fileFilter As Boolean
            Dim projectId As Integer = 0
            Dim projectsStr As String = ""
            Dim userProjectList As String = "0 All projects" + space + vbCr
            Dim processAllBySpacingTrick As Boolean = False
            Dim showProjList As Boolean = True

            ' These arrays grow with ReDim Preserve as entries are found. Each is sized one slot
            ' beyond what is needed, and only the entries below the matching counter are read.
            Dim eraseHeaderArray() As String
            Dim zappedHArray() As String
            Dim dummyHArray() As String
            Dim zappedIncArray() As String
            Dim removedIncArray() As String
            Dim requiredIncArray() As String
            Dim zappedIncludeArray() As String
            Dim zappedFileArray() As String
            Dim zapIncString As String
            Dim reportPane As EnvDTE.OutputWindowPane
            Dim dumpPane As EnvDTE.OutputWindowPane
            SetupPanes(dumpPane, reportPane, captionInfoString + vbCr + divider + vbCr)

            reportPane.OutputString("This Solution " + _ApplicationObjects.DTE.Solution.FullName + " has " + numProjects.ToString + " projects" + vbCr)

            HeaderTools.ShowProjList(showProjList, numProjects, space, userProjectList)
            projectId = SelectProject(userProjectList, numProjects, reportPane)
            If 0 = projectId Then
                processAllBySpacingTrick = True
            End If

            reportPane.OutputString(userProjectList)

            DoFileFilter(fileFilterString, fileFilter, fileFilterStrings, reportPane, space)

            ' numZapped counts headers with at least one removed include, numZappedIncludes counts
            ' removed includes in all headers, and numDummyH counts temporary headers to delete.
            ' totalOK and totalNumCompileFailures become removed and tried include totals.
            Dim numZapped As Integer = 0
            Dim totalNumCompileFailures As Integer = 0
            Dim totalOK As Integer = 0
            Dim numZappedIncludes As Integer = 0
            Dim numDummyH As Integer = 0

            For i = 1 To numProjects
                If processAllBySpacingTrick Then
                    projectId = i
                End If

                If (i = projectId) Then
                    Dim compileOK() As Boolean
                    ReDim compileOK(100)
                    Dim vcProj As VCProject = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                    Dim vcFiles As IVCCollection
                    Dim fileCount As Integer = 0
                    Dim j As Integer
                    Dim countHdrs As Integer = 0
                    Dim totalProjCompileTime As Double = 0
                    Dim projNumCompileOK As Integer = 0
                    Dim projNumCompileFailures As Integer = 0
                    Dim k As Integer
                    Dim validFile() As Boolean
                    Dim required() As Boolean
                    Dim compileTime() As Double
                    Dim l As Integer
                    Dim errors() As String
                    vcFiles = CType(vcProj.Files, IVCCollection)

                    ReDim required(vcFiles.Count)
                    ReDim validFile(vcFiles.Count)

                    For k = 1 To vcFiles.Count
                        required(k) = True
                    Next

                    ReDim compileOK(vcFiles.Count)
                    ReDim errors(vcFiles.Count)
                    ReDim compileTime(vcFiles.Count)
                    DisplayProjectName(vcProj, reportPane)
                    countHdrs = CType(DetermineValidHeaderFiles(vcFiles, validFile, fileFilter, fileFilterString, fileCount, fileFilterStrings), Integer)
                    reportPane.OutputString(vbCr + countHdrs.ToString + " / " + fileCount.ToString + " header files are to be processed" + vbCr)
                    DisplayHeaders(vcFiles, validFile, dumpPane, fileSpacing, fileDisplayWidth)
                    dumpPane.OutputString(vbCr + divider + vbCr)


                    ' First pass: each selected header must compile alone before its includes are
                    ' tested. A failure or an exception asks OK to continue or Cancel. Cancel
                    ' leaves the routine at once, so no commit prompt or cleanup runs.
                    For j = 1 To vcFiles.Count
                        Dim vcFile As VCFile
                        Dim result1 As Boolean
                        _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                        vcFile = CType(vcFiles.Item(j), VCFile)
                        result1 = False

                        Try
                            If validFile(j) Then
                                result1 = CompileHeader(vcFile, vcProj, dummyStr, dumpPane, totalProjCompileTime, compileTime(j), compileOK(j), errors(j), required(j), projNumCompileOK, projNumCompileFailures)
                                If result1 = False Then
                                    Dim Result2 As MsgBoxResult = MsgBox(vcFile.FullPath + " doesn't compile you should fix this first", MsgBoxStyle.OkCancel, appName)
                                    If Result2 = MsgBoxResult.Cancel Then
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Catch ex As System.Exception
                            Dim Result3 As MsgBoxResult = MsgBox("Skippable visual studio issue I think - it can't handle too many compilations running for some reason I have yet to understand." + ex.Message, MsgBoxStyle.OkCancel, appName)
                            If Result3 = MsgBoxResult.Cancel Then
                                Exit Sub
                            End If
                        End Try
                        ' Documents are closed without saving after each header as well as before,
                        ' so the erased temporary .cpp is never written back.
                        _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                    Next

                    ' Second pass: for every selected header, including ones that failed the first
                    ' pass when the user chose OK, collect its includes, then test them one by
                    ' one.
                    For j = 1 To vcFiles.Count
                        If validFile(j) Then
                            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                            Dim vcFile As VCFile
                            vcFile = CType(vcFiles.Item(j), VCFile)

                            Dim lresult As vsFindResult = vsFindResult.vsFindResultFound
                            Dim numZapIncludes As Integer = 0
                            Dim foundAll As Boolean = False
                            Dim numRemoved As Integer = 0
                            Dim numRequired As Integer = 0
                            ' The whole header is selected so that the backward #include search
                            ' below works inside it, just as in CountIncludes.
                            _ApplicationObjects.DTE.ItemOperations.OpenFile(vcFile.FullPath, EnvDTE.Constants.vsViewKindPrimary)
                            _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
                            _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)

                            ' This is the same bottom-to-top search and line parsing as
                            ' CountIncludes, but it also stores each whole uncommented line, with
                            ' leading blanks trimmed, for the trials.
                            While Not foundAll
                                _ApplicationObjects.DTE.Find.Action = EnvDTE.vsFindAction.vsFindActionFind
                                _ApplicationObjects.DTE.Find.FindWhat = "#include"
                                _ApplicationObjects.DTE.Find.Target = EnvDTE.vsFindTarget.vsFindTargetCurrentDocumentSelection
                                _ApplicationObjects.DTE.Find.MatchCase = False
                                _ApplicationObjects.DTE.Find.MatchWholeWord = True
                                _ApplicationObjects.DTE.Find.Backwards = True
                                _ApplicationObjects.DTE.Find.MatchInHiddenText = False
                                _ApplicationObjects.DTE.Find.PatternSyntax = EnvDTE.vsFindPatternSyntax.vsFindPatternSyntaxLiteral

                                lresult = _ApplicationObjects.DTE.Find.Execute()

                                If lresult = vsFindResult.vsFindResultNotFound Then
                                    foundAll = True
                                Else
                                    _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfLine()
                                    _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfLine(True)


                                    Dim selection As String
                                    Dim pos As Integer

                                    selection = _ApplicationObjects.DTE.ActiveDocument.Selection.Text
                                    selection = LTrim(selection)
                                    Dim str2 As String = selection
                                    selection = Left(selection, 2)

                                    If selection = "//" Then
                                        'Do nothing - because its commented out.
                                    Else
                                        ' zappedIncArray is shared by all headers, but
                                        ' numZapIncludes restarts at 0 for each header. Only the
                                        ' first numZapIncludes entries belong to the current
                                        ' header.
                                        ReDim Preserve zappedIncArray(numZapIncludes + 1)
                                        zappedIncArray(numZapIncludes) = str2

                                        pos = str2.IndexOf("""")  'returns -1 if doesn't exist.
                                        If pos < 0 Then
                                            pos = str2.IndexOf("<")
                                        End If
                                        If pos > 0 Then
                                            str2 = str2.Substring(pos)
                                        End If
                                        str2 = str2.Trim(""""c)
                                        str2 = str2.Trim("<"c)
                                        str2 = str2.Trim(">"c)

                                        zapIncString = zapIncString & str2 & " "
                                        numZapIncludes = numZapIncludes + 1
                                    End If

                                    _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfLine()
                                    ' An include on the first line leaves no line above to search.
                                    foundAll = (_ApplicationObjects.DTE.ActiveDocument.Selection.ActivePoint.Line = 1)
                                    _ApplicationObjects.DTE.ActiveDocument.Selection.CharLeft()
                                    _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument(True)
                                End If
                            End While

                            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)

                            ' The count is the number of uncommented #include lines found, which
                            ' is also the number of trials about to run.
                            dumpPane.OutputString(vbCr + "About to try to remove " + numZapIncludes.ToString + " includes" + vbCr)

                            ' Temporary header name: every '.' in the file's name becomes '_', and
                            ' the tool name plus ".h" is appended. Example: C:\src\a.h becomes
                            ' C:\src\a_hHeaderIncludeZap.h, next to the original.
                            hDummyStr = vcFile.FullPath
                            hDummyStr = Path.Combine(Path.GetDirectoryName(hDummyStr), Path.GetFileName(hDummyStr).Replace(".", "_"))
                            hDummyStr = hDummyStr + appName + ".h"  'temporary filename to compile

                            Dim vcFile1 As VCFile
                            ' AddHFileToProject creates the temporary header and adds it to the
                            ' project. The project then holds a copy for CompileHeader to include,
                            ' and the original header is not edited during the trials.
                            vcFile1 = AddHFileToProject(hDummyStr, vcProj)

                            ' Every temporary header is recorded here whether or not any include
                            ' is removed, so the cleanup loop deletes all of them.
                            ReDim Preserve dummyHArray(numDummyH + 1)
                            dummyHArray(numDummyH) = hDummyStr
                            numDummyH = numDummyH + 1

                            ' The temporary header now holds the original's full text, and every
                            ' trial starts from it.
                            MyFileCopy(vcFile.FullPath, vcFile1.FullPath)

                            ' first makes sure each header gets only one entry in the commit
                            ' lists, however many of its includes are removed.
                            Dim first As Boolean = False
                            ' Trials are cumulative. Each one runs with every earlier kept removal
                            ' still commented out, so the removed set is one that compiles
                            ' together, not a set of removals tested one by one.
                            For l = 0 To numZapIncludes - 1

                                ' The temporary header is reopened and fully selected, so the
                                ' replace below is limited to that document.
                                _ApplicationObjects.DTE.ItemOperations.OpenFile(hDummyStr, EnvDTE.Constants.vsViewKindPrimary)
                                _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
                                _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)


                                ' ReplaceAll comments out every exact copy of the stored line by
                                ' prefixing "//?". For example, #include "b.h" becomes //?#include
                                ' "b.h". Unlike the search above, this match is case-sensitive.
                                _ApplicationObjects.DTE.Find.Action = EnvDTE.vsFindAction.vsFindActionReplaceAll
                                _ApplicationObjects.DTE.Find.FindWhat = zappedIncArray(l)
                                _ApplicationObjects.DTE.Find.ReplaceWith = "//?" + zappedIncArray(l)
                                _ApplicationObjects.DTE.Find.Target = EnvDTE.vsFindTarget.vsFindTargetCurrentDocumentSelection
                                _ApplicationObjects.DTE.Find.MatchCase = True
                                _ApplicationObjects.DTE.Find.MatchWholeWord = True
                                _ApplicationObjects.DTE.Find.Backwards = True
                                _ApplicationObjects.DTE.Find.MatchInHiddenText = False
                                _ApplicationObjects.DTE.Find.PatternSyntax = EnvDTE.vsFindPatternSyntax.vsFindPatternSyntaxLiteral

                                lresult = _ApplicationObjects.DTE.Find.Execute()

                                ' If nothing was replaced, no trial runs, and the include goes in
                                ' neither the required list nor the removed list.
                                If lresult = vsFindResult.vsFindResultReplaced Then
                                    Dim result2 As Boolean
                                    ' Each trial compile also adds to projNumCompileOK or
                                    ' projNumCompileFailures and to totalProjCompileTime. It
                                    ' overwrites compileTime(j), compileOK(j) and errors(j).
                                    result2 = CompileHeader(vcFile1, vcProj, dummyStr, dumpPane, totalProjCompileTime, compileTime(j), compileOK(j), errors(j), required(j), projNumCompileOK, projNumCompileFailures)
                                    ' CompileHeader compiles a temporary .cpp that includes the
                                    ' edited copy. The copy's own temporary .cpp name follows the
                                    ' same rule, giving a_hHeaderIncludeZap_hHeaderIncludeZap.cpp.
                                    If result2 Then
                                        dumpPane.OutputString(vbCr + zappedIncArray(l) + " seems to be NOT required" + vbCr)
                                        _ApplicationObjects.DTE.ItemOperations.OpenFile(vcFile1.FullPath, EnvDTE.Constants.vsViewKindPrimary)
                                        ReDim Preserve removedIncArray(numRemoved + 1)
                                        removedIncArray(numRemoved) = zappedIncArray(l)
                                        numRemoved = numRemoved + 1

                                        ' A header's first removal records the original path and
                                        ' its temporary copy, pairing them for the commit step.
                                        If Not first Then
                                            ReDim Preserve eraseHeaderArray(numZapped + 1)
                                            ReDim Preserve zappedHArray(numZapped + 1)
                                            eraseHeaderArray(numZapped) = vcFile.FullPath
                                            zappedHArray(numZapped) = vcFile1.FullPath
                                            numZapped = numZapped + 1
                                            first = True
                                        End If

                                    Else
                                        _ApplicationObjects.DTE.ItemOperations.OpenFile(vcFile1.FullPath, EnvDTE.Constants.vsViewKindPrimary)
                                        ' A failed trial reverts the ReplaceAll with Undo on the
                                        ' temporary header, so the include is back before the next
                                        ' trial.
                                        _ApplicationObjects.DTE.ActiveDocument.Undo()
                                        dumpPane.OutputString(vbCr + zappedIncArray(l) + " seems to be required" + vbCr)
                                        ReDim Preserve requiredIncArray(numRequired + 1)
                                        requiredIncArray(numRequired) = zappedIncArray(l)
                                        numRequired = numRequired + 1
                                    End If
                                End If
                                ' Saving all documents writes the temporary header in its current
                                ' state. Kept removals then reach the disk for later trials and
                                ' for the commit copy.
                                _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesYes)
                            Next

                            ' Only the project entry is removed here. The file stays on disk until
                            ' the cleanup loop below deletes it.
                            vcFile1.Remove()  'Remove the dummy dependencies header file from the project.

                            reportPane.OutputString(vbCr + divider + vbCr)
                            reportPane.OutputString("*** Processing " + vcFile.FullPath + " ***" + vbCr)
                            reportPane.OutputString(divider + vbCr)
                            reportPane.OutputString(vbCr + "    ---Initial(" + numZapIncludes.ToString + ")        (" + vcFile.Name + ")---" + vbCr + vbCr)
                            For l = 0 To numZapIncludes - 1
                                reportPane.OutputString("           " + zappedIncArray(l) + vbCr)
                            Next

                            reportPane.OutputString(vbCr + "    ---Required(" + numRequired.ToString + ")       (" + vcFile.Name + ")---" + vbCr + vbCr)
                            For l = 0 To numRequired - 1
                                reportPane.OutputString("           " + requiredIncArray(l) + vbCr)
                            Next

                            reportPane.OutputString(vbCr + "    ---Removed(" + numRemoved.ToString + ")        (" + vcFile.Name + ")---" + vbCr + vbCr)

                            ' Each removed include is also added, with its header's path, to the
                            ' lists the final report prints.
                            For l = 0 To numRemoved - 1
                                reportPane.OutputString("           " + removedIncArray(l) + vbCr)
                                ReDim Preserve zappedFileArray(numZappedIncludes + 1)
                                ReDim Preserve zappedIncludeArray(numZappedIncludes + 1)
                                zappedIncludeArray(numZappedIncludes) = removedIncArray(l)
                                zappedFileArray(numZappedIncludes) = vcFile.FullPath
                                numZappedIncludes = numZappedIncludes + 1
                            Next

                            reportPane.OutputString(divider + vbCr)
                            reportPane.OutputString("File Report : " + numRemoved.ToString + "/" + numZapIncludes.ToString + " includes eliminated from " + vcFile.FullPath + vbCr + divider + vbCr)

                            ' totalOK adds this header's removed includes and
                            ' totalNumCompileFailures adds the includes it tried. The final line
                            ' then reads "removed/tried includes zapped".
                            totalOK = totalOK + numRemoved
                            totalNumCompileFailures = totalNumCompileFailures + numZapIncludes
                        End If
                    Next

                End If
            Next

            ' Nothing is written back unless the user agrees once for all the headers and then
            ' once for each header.
            Dim commitResult As MsgBoxResult = MsgBox("Commit Header Changes to " + numZapped.ToString + " headers?", MsgBoxStyle.YesNo, appName)
            If commitResult = MsgBoxResult.Yes Then
                For i = 0 To numZapped - 1
                    Dim resultYesNo As MsgBoxResult = MsgBox("Commit Header Changes to " + eraseHeaderArray(i) + "?", MsgBoxStyle.YesNo, appName)
                    If resultYesNo = MsgBoxResult.Yes Then
                        ' MyFileCopy copies the temporary header's text over the original through
                        ' the editor and saves the original.
                        MyFileCopy(zappedHArray(i), eraseHeaderArray(i))
                    End If
                Next
            End If

            ' Each temporary header is deleted along with the temporary .cpp its trials used, if
            ' they are still on disk.
            For i = 0 To numDummyH - 1
                dumpPane.OutputString(vbCr + dummyHArray(i) + " is to be deleted...")
                If File.Exists(dummyHArray(i)) Then
                    File.Delete(dummyHArray(i))
                    dumpPane.OutputString(dummyHArray(i) + " DELETED" + vbCr)
                End If

                ' The name is rebuilt the way CompileHeader builds it: dots in the temporary
                ' header's file name become underscores, then the tool name and ".cpp" follow. For
                ' example, a_hHeaderIncludeZap.h becomes
                ' a_hHeaderIncludeZap_hHeaderIncludeZap.cpp.
                Dim zappedCpp As String = Path.Combine(Path.GetDirectoryName(dummyHArray(i)), Path.GetFileName(dummyHArray(i)).Replace(".", "_")) + appName + ".cpp"    'Delete the dummy cpp file
                If File.Exists(zappedCpp) Then
                    File.Delete(zappedCpp)
                    dumpPane.OutputString(zappedCpp + " DELETED" + vbCr)
                End If
            Next

            reportPane.OutputString(vbCr + divider + vbCr + "FINAL REPORT" + vbCr + vbCr)
            ' The final report lists every removed include next to the header it came from, in the
            ' order the headers were processed.
            For i = 0 To numZappedIncludes - 1
                reportPane.OutputString("Zapped        " + zappedIncludeArray(i) + "               (" + zappedFileArray(i) + ")" + vbCr)
            Next
            reportPane.OutputString(vbCr + totalOK.ToString + "/" + totalNumCompileFailures.ToString + " includes zapped")

            reportPane.OutputString(vbCr + "======================================= END OF " + fullAppName + " =============================================" + vbCr)
            reportPane.Activate()

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)

            ' Selecting and copying the report pane puts the whole report on the system clipboard.
            reportPane.TextDocument.Selection.SelectAll()
            reportPane.TextDocument.Selection.Copy()

            Dim sw As StreamWriter
            ' A per-user log file named after Environment.UserName is created or overwritten with
            ' a single line. The report text itself is not written to it.
            sw = New StreamWriter("T:\headerZap\" + Environment.UserName + ".log")
            sw.WriteLine("Report by " + Environment.UserName + vbCr)
            sw.Close()

            ' The closing instructions are shown in a message box and also appended to the dump
            ' pane.
            Dim files As String = "Now... you must SNDBS build the PS3 Beta Solution, let it spit out all the errors it can." + vbCrLf + _
                     vbCrLf + _
                     "          - Fix errors by including the appropriate header file in the cpps that don’t compile." + vbCrLf + _
                     "               (You are best to goto the definition of the ‘code item’ that isn’t defined. " + vbCrLf + _
                     "               Mouse hover over the filename tab to get the filename." + vbCrLf + _
                     "               #include this header in the appropriate section of the cpp.)" + vbCrLf + _
                     vbLf + _
                     "          - Alphabetically sort the header section you have touched – see sort macro." + vbCrLf + _
                     vbLf + _
                     "When PS3 builds fine, build 360 Beta with Incredibuild. Fix any errors as above."

            MsgBox(files, MsgBoxStyle.Information, appName + " - your almost there!")
            dumpPane.OutputString(files)
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Information, fullAppName)
        End Try
    End Sub

    ''' <summary>
    ''' Lists selected headers whose text contains no "#ifndef" at all, using the project prompt,
    ''' filter and header selection shared with the other routines. A header counts as guarded if
    ''' the word appears anywhere in it; its position and any matching #define are not checked.
    ''' Headers without it are counted in projNumCompileFailures and named in the report pane.
    ''' </summary>
    Public Sub MissingHeaderGuards()
        Dim appName As String = "MissingHeaderGuards"
        Dim fullAppName As String = "JalbeNix - " + appName
        Dim reportPane As EnvDTE.OutputWindowPane
        Dim dumpPane As EnvDTE.OutputWindowPane

        Try

            If (_ApplicationObjects.DTE.Documents.Count > 0) Then
                MsgBox("Close all open documents manually, this tool will now exit.", MsgBoxStyle.Information, fullAppName)
                Exit Sub
            End If

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesYes)

            Dim macroNetInfo As String = "Purpose : " + vbCr + _
               "      - Detects missing Header guards"
            Dim divider As String = "=============================================================================================================================="
            Dim space As String = "                                                                     "
            Dim version As Single = 1.1
            Dim fileSpacing As Integer = 30
            Dim fileDisplayWidth As Integer = 4
            Dim captionInfoString As String = fullAppName + " v" + version.ToString

            Dim selection As MsgBoxResult = MsgBox(macroNetInfo, MsgBoxStyle.OkCancel, captionInfoString)
            If selection = MsgBoxResult.Cancel Then Exit Sub

            Dim numProjects As Integer = _ApplicationObjects.DTE.Solution.Projects.Count

            Dim dummyStr As String = appName + ".cpp"

            Dim fileFilter As Boolean
            Dim fileFilterString As String
            Dim fileFilterStrings() As String
            Dim projectId As Integer = 0
            Dim totalOK As Integer = 0
            Dim totalNumCompileFailures As Integer = 0
            Dim totalHeaderCount As Integer = 0
            Dim totalCompileTime As Double = 0
            Dim projectsStr As String = ""
            Dim userProjectList As String = "0 All projects" + space + vbCr
            Dim processAllBySpacingTrick As Boolean = False

            Dim showCompileFailures As Boolean = True
            Dim showCompileOK As Boolean = False
            Dim showCompileTimes As Boolean = True
            Dim showProjList As Boolean = True
            SetupPanes(dumpPane, reportPane, captionInfoString + vbCr + divider + vbCr)

            reportPane.OutputString("This Solution " + _ApplicationObjects.DTE.Solution.FullName + " has " + numProjects.ToString + " projects" + vbCr)

            HeaderTools.ShowProjList(showProjList, numProjects, space, userProjectList)
            projectId = SelectProject(userProjectList, numProjects, reportPane)
            If 0 = projectId Then
                processAllBySpacingTrick = True
            End If

            reportPane.OutputString(userProjectList)

            DoFileFilter(fileFilterString, fileFilter, fileFilterStrings, reportPane, space)

            Dim i As Integer

            For i = 1 To numProjects
                If processAllBySpacingTrick Then
                    projectId = i
                End If

                If (i = projectId) Then
                    Dim compileOK() As Boolean
                    ReDim compileOK(100)
                    Dim vcProj As VCProject = CType(_ApplicationObjects.DTE.Solution.Projects.Item(projectId).Object, VCProject)
                    Dim vcFiles As IVCCollection
                    Dim fileCount As Integer = 0
                    Dim vcFile As VCFile
                    Dim j As Integer
                    Dim countHdrs As Integer = 0
                    Dim totalProjCompileTime As Double = 0
                    Dim projNumCompileOK As Integer = 0
                    Dim projNumCompileFailures As Integer = 0
                    Dim k As Integer
                    Dim validFile() As Boolean
                    Dim required() As Boolean
                    Dim compileTime() As Double
                    Dim errors() As String
                    vcFiles = CType(vcProj.Files, IVCCollection)

                    ReDim required(vcFiles.Count)
                    ReDim validFile(vcFiles.Count)

                    For k = 1 To vcFiles.Count
                        required(k) = True
                    Next

                    ReDim compileOK(vcFiles.Count)
                    ReDim errors(vcFiles.Count)
                    ReDim compileTime(vcFiles.Count)
                    DisplayProjectName(vcProj, reportPane)
                    countHdrs = CType(DetermineValidHeaderFiles(vcFiles, validFile, fileFilter, fileFilterString, fileCount, fileFilterStrings), Integer)
                    reportPane.OutputString(vbCr + countHdrs.ToString + " / " + fileCount.ToString + " header files are to be processed" + vbCr)
                    DisplayHeaders(vcFiles, validFile, dumpPane, fileSpacing, fileDisplayWidth)
                    dumpPane.OutputString(vbCr + divider + vbCr)

                    For j = 1 To vcFiles.Count
                        _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)
                        vcFile = CType(vcFiles.Item(j), VCFile)
                        Try
                            If validFile(j) Then
                                ' The header is opened and fully selected so the search below
                                ' covers the whole file.
                                _ApplicationObjects.DTE.ItemOperations.OpenFile(vcFile.FullPath, EnvDTE.Constants.vsViewKindPrimary)
                                _ApplicationObjects.DTE.ActiveDocument.Selection.StartOfDocument()
                                _ApplicationObjects.DTE.ActiveDocument.Selection.EndOfDocument(True)

                                _ApplicationObjects.DTE.Find.Action = EnvDTE.vsFindAction.vsFindActionFind
                                _ApplicationObjects.DTE.Find.FindWhat = "#ifndef"
                                _ApplicationObjects.DTE.Find.Target = EnvDTE.vsFindTarget.vsFindTargetCurrentDocumentSelection
                                _ApplicationObjects.DTE.Find.MatchCase = False
                                _ApplicationObjects.DTE.Find.MatchWholeWord = True
                                ' A forward search over the whole-file selection only needs one
                                ' hit, so a single Execute settles the question for this header.
                                _ApplicationObjects.DTE.Find.Backwards = False
                                _ApplicationObjects.DTE.Find.MatchInHiddenText = False
                                _ApplicationObjects.DTE.Find.PatternSyntax = EnvDTE.vsFindPatternSyntax.vsFindPatternSyntaxLiteral
                                Dim lresult As vsFindResult
                                lresult = _ApplicationObjects.DTE.Find.Execute()

                                ' Not found means no "#ifndef" anywhere in the file, matched
                                ' without regard to case and as a whole word.
                                If lresult = vsFindResult.vsFindResultNotFound Then
                                    projNumCompileFailures = projNumCompileFailures + 1
                                    reportPane.OutputString(vcFile.FullPath + " has no " + _ApplicationObjects.DTE.Find.FindWhat + vbCr)
                                Else
                                    projNumCompileOK = projNumCompileOK + 1
                                End If
                            End If
                        Catch ex As System.Exception
                            MsgBox("Skippable visual studio issue I think - it can't handle too many compilations running for some reason I have yet to understand." + ex.Message)
                        End Try
                    Next
                End If
            Next

            ' Only the per-header lines are reported. The two counters are not printed, and no
            ' summary line follows.
            reportPane.OutputString(vbCr + divider + vbCr)
            reportPane.OutputString(vbCr + "======================= END OF " + fullAppName + " =============================" + vbCr)
            reportPane.Activate()

            _ApplicationObjects.DTE.Documents.CloseAll(vsSaveChanges.vsSaveChangesNo)

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Information, fullAppName)
        End Try
    End Sub




End Module
End Namespace
