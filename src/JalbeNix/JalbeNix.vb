' Visual Studio macros that work through the shared DTE object declared in _ApplicationObjects,
' which the routines read and which must be set before any of them runs. Misc sorts the selected
' lines of the active text document as one undoable edit. It also gathers IDE, user, add-in and
' environment details into a report that goes both to a named Output pane and to a message box.
' www opens fixed pages in the IDE's browser or runs a web search on the selected text. Its
' selection helpers read that text from the Output window, an HTML editor or a plain text
' selection, and select the word at the caret when nothing is selected.
Imports EnvDTE
Imports System.Runtime.CompilerServices
Imports System.Web.HttpUtility
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows.Forms

Namespace JalbeNix

Public Module Misc

    ''' <summary>
    ''' Sorts whole lines touched by the selection, in either selection direction; the open undo
    ''' context makes the delete and all re-inserts a single undo step.
    ''' </summary>
    Public Sub AlphabeticalSort()
        DTE.UndoContext.Open("Sort alphabetically")
        Try
            Dim doc As EnvDTE.TextDocument = DirectCast(DTE.ActiveDocument.Object("TextDocument"), EnvDTE.TextDocument)
            Dim sel As EnvDTE.TextSelection = doc.Selection

            ' Negative when the caret sits above the anchor; the branch below swaps the points so
            ' sp always starts the block and ep ends it.
            Dim l_cnt As Integer = sel.ActivePoint.Line - sel.AnchorPoint.Line
            Dim sp, ep As EnvDTE.EditPoint
            If l_cnt < 0 Then
                l_cnt = -l_cnt
                sp = sel.ActivePoint.CreateEditPoint()
                ep = sel.AnchorPoint.CreateEditPoint()
            Else
                sp = sel.AnchorPoint.CreateEditPoint()
                ep = sel.ActivePoint.CreateEditPoint()
            End If

            sp.StartOfLine()
            ' A partly selected last line is taken up to its end; its line break is not deleted, so
            ' none is inserted after the last sorted line.
            Dim lastBreak As String = vbCrLf
            If Not ep.AtStartOfLine Then
                ep.EndOfLine()
                l_cnt = l_cnt + 1
                lastBreak = ""
            End If

            ' A single line has nothing to sort, but the undo context is still closed below, as it is
            ' when anything here throws.
            If l_cnt > 1 Then
                ' VB array bounds are inclusive, so this holds exactly l_cnt lines.
                Dim s_array(l_cnt - 1) As String
                Dim l As Integer = 0
                Do While (l < l_cnt)
                    ' GetLines from n to n+1 yields line n's text without its line break, so
                    ' breaks are added back on insert.
                    s_array(l) = sp.GetLines(sp.Line + l, sp.Line + l + 1)
                    l = l + 1
                Loop

                ' Default string comparison, so ordering follows the current culture rather than
                ' raw character codes.
                Array.Sort(s_array)
                sp.Delete(ep)

                l = 0
                Do While (l < l_cnt)
                    ' Insert leaves sp after the inserted text, so successive inserts come out in
                    ' sorted order.
                    sp.Insert(CStr(s_array.GetValue(l)))
                    sp.Insert(If(l < l_cnt - 1, vbCrLf, lastBreak))
                    l = l + 1
                Loop
            End If
        Finally
            DTE.UndoContext.Close()
        End Try
    End Sub

    Private Function GetReportPane() As OutputWindowPane
        ' The report pane lives in the IDE's Output tool window.
        Dim ow As OutputWindow = DirectCast(DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object, OutputWindow)
        Dim paneName As String
        paneName = "Tools Report"

        Try
            Return ow.OutputWindowPanes.Item(paneName)
        Catch e As Exception
            ' Looking up a missing pane throws, so the first call creates the pane and later calls
            ' reuse it.
            Return ow.OutputWindowPanes.Add(paneName)
        End Try
    End Function

    Public Sub VSInfo()
        Dim countAddins As Integer = 1
        Dim details As String = "JalbeNix - Visual Studio Information" & vbLf & "=========================" & vbLf

        details &= vbLf & "BASIC INFO" & vbLf & "=====================" & vbLf
        details &= "Name = " & DTE.FullName & vbLf
        details &= "Edition = " & DTE.Edition & vbLf
        details &= "Reigstry Root = " & DTE.RegistryRoot.ToString & vbLf
        details &= "Verison = " & DTE.Version & vbLf
        details &= "OSVersion = " & System.Environment.OSVersion.ToString & vbLf
        details &= "LocalID = " & DTE.LocaleID.ToString & vbLf
        details &= "Mode = " & DTE.Mode.ToString & vbLf

        details &= vbLf & "USER INFO" & vbLf & "=====================" & vbLf
        details &= "User Name = " & System.Environment.UserName & vbLf
        details &= "UserDomainName = " & System.Environment.UserDomainName & vbLf
        details &= "MachineName = " & System.Environment.MachineName & vbLf
        details &= "ProcessorCount = " & System.Environment.ProcessorCount.ToString & vbLf

        details &= vbLf & "ADDINS" & vbLf & "=====================" & vbLf
        For countAddins = 1 To DTE.AddIns.Count
            ' An add-in whose name or description can't be read is skipped so the rest of the
            ' report is still built.
            Try
                details &= DTE.AddIns.Item(countAddins).Name & " " & DTE.AddIns.Item(countAddins).Description & vbLf
            Catch ex As Exception
            End Try
        Next

        details &= vbLf & "ENVIRONMENT VARS" & vbLf & "=====================" & vbLf
        Try
            ' A missing variable comes back as Nothing and ToString then throws, which the Catch
            ' turns into the NOT SET line.
            details &= "RAGE_DIR = " & System.Environment.GetEnvironmentVariables.Item("RAGE_DIR").ToString & vbLf
        Catch e As Exception
            details &= "RAGE_DIR = NOT SET!!!" + vbLf
        End Try

        Try
            details &= "BUILD_FOLDER = " & System.Environment.GetEnvironmentVariables.Item("BUILD_FOLDER").ToString & vbLf
        Catch e As Exception
            details &= "BUILD_FOLDER = NOT SET!!!" + vbLf
        End Try

        Try
            details &= "SCE_PS3_ROOT = " & System.Environment.GetEnvironmentVariables.Item("SCE_PS3_ROOT").ToString & vbLf
        Catch e As Exception
            details &= "SCE_PS3_ROOT = NOT SET!!!" + vbLf
        End Try

        details &= "Path = " & System.Environment.GetEnvironmentVariables.Item("Path").ToString & vbLf

        ' The same text goes to the Output pane, where it stays, and to a blocking message box.
        GetReportPane().OutputString(details)
        MsgBox(details, MsgBoxStyle.Information, "Visual Studio Information")
    End Sub

End Module

Public Module www

    Public Sub RStarWiki()
        ' Each of these routines opens a fixed page in the IDE's own web browser window.
        DTE.ItemOperations.Navigate("http://wiki.example/wiki/index.php?title=Main_Page")
    End Sub

    Public Sub BuildMachineBetaPS3()
        DTE.ItemOperations.Navigate("http://buildps3.example/autobuild/1236004lastBuildProjectBeta.html")
    End Sub

    Public Sub BuildMachineBeta360()
        DTE.ItemOperations.Navigate("http://build360.example/autobuild/1236004lastBuildProjectBeta.html")
    End Sub

    Public Sub SearchGoogleForSelectedText()
        ' Whitespace-only selections trim to empty, and nothing is searched.
        Dim query As String = ActiveWindowSelection.Trim

        If query.Length > 0 Then
            ' The selected text is URL-encoded so spaces and symbols survive as a single query
            ' parameter.
            DTE.ItemOperations.Navigate("http://www.google.com/search?q=" & UrlEncode(query))
        End If
    End Sub

    Public Sub SearchMSDNViaGoogleForSelectedText()
        Dim query As String = ActiveWindowSelection.Trim

        If query.Length > 0 Then
            ' The query is prefixed with a site restriction, so results come from that one site.
            DTE.ItemOperations.Navigate("http://www.google.com/search?hl=en&q=site%3Amsdn.microsoft.com+" & UrlEncode(query))
        End If
    End Sub

    Public Sub BBCNews()
        DTE.ItemOperations.Navigate("http://www.bbc.co.uk/news/")
    End Sub

#Region "Shared Selection methods"

    ''' <summary>
    ''' Chooses where to read the selection from by the active window's kind; the fixed GUID routes
    ''' to the HTML editor path, and any other window is read as a text selection.
    ''' </summary>
    Private Function ActiveWindowSelection() As String
        If DTE.ActiveWindow.ObjectKind = EnvDTE.Constants.vsWindowKindOutput Then
            Return OutputWindowSelection()
        ElseIf DTE.ActiveWindow.ObjectKind = "{57312C73-6202-49E9-B1E1-40EA1A6DC1F6}" Then
            Return HTMLEditorSelection()
        Else
            Return SelectionText(DirectCast(DTE.ActiveWindow.Selection, EnvDTE.TextSelection))
        End If
    End Function

    Private Function HTMLEditorSelection() As String
        Dim htmlWindow As EnvDTE.HTMLWindow = DirectCast(DTE.ActiveDocument.ActiveWindow.Object, EnvDTE.HTMLWindow)
        Dim textWindow As EnvDTE.TextWindow = DirectCast(htmlWindow.CurrentTabObject, EnvDTE.TextWindow)

        Return SelectionText(textWindow.Selection)
    End Function

    Private Function OutputWindowSelection() As String
        Dim aWin As EnvDTE.Window = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        Dim oWin As EnvDTE.OutputWindow = DirectCast(aWin.Object, EnvDTE.OutputWindow)
        ' The active pane is looked up again by name to reach its TextDocument and selection.
        Dim activePane As EnvDTE.OutputWindowPane = oWin.OutputWindowPanes.Item(oWin.ActivePane.Name)
        Return SelectionText(activePane.TextDocument.Selection)
    End Function

    Private Function SelectionText(ByVal sel As EnvDTE.TextSelection) As String
        If sel Is Nothing Then Return ""
        ' An empty selection is widened to the word at the caret, which changes the visible
        ' selection in the editor.
        If sel.Text.Length = 0 Then SelectWord(sel)
        ' Selections of two characters or fewer count as nothing, so callers skip the search.
        If sel.Text.Length <= 2 Then Return ""
        Return sel.Text
    End Function

    Private Sub SelectWord(ByVal sel As EnvDTE.TextSelection)
        Dim selPoint As EnvDTE.EditPoint = sel.ActivePoint.CreateEditPoint

        ' Extends the selection back one word only to learn where that word starts.
        sel.WordLeft(True, 1)
        Dim lng As Integer = sel.TextRanges.Item(1).StartPoint.Line
        Dim off As Integer = sel.TextRanges.Item(1).StartPoint.LineCharOffset
        selPoint.MoveToLineAndOffset(lng, off)
        ' Moves the caret to the word start without extending, then selects one word forward from
        ' there.
        sel.MoveToPoint(selPoint)
        sel.WordRight(True, 1)
    End Sub

#End Region

End Module

Public Module _ApplicationObjects
    ''' <summary>
    ''' Every macro here reads DTE directly, so it must be assigned first; ContextStatic gives each
    ''' context its own copy.
    ''' </summary>
    <ContextStatic()>
    Public DTE As EnvDTE._DTE

End Module

End Namespace
