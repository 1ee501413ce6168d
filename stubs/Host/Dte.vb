' Part of the Visual Studio stand-in: the application object that the macros reach as DTE, with
' its documents, windows, Output window panes, find, item operations, globals and undo context.
' Only the members the macros call are here; Proxies.vb makes the EnvDTE interfaces of them.
Imports System.Globalization

Namespace VsStandIn

<StandInFor(GetType(EnvDTE._DTE), GetType(EnvDTE.DTE))>
Public Class Dte
    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property Windows As WindowList
    Public ReadOnly Property OutputWindow As OutputWindow
    Public ReadOnly Property UndoContext As New UndoContext()
    Public ReadOnly Property Find As Find
    Public ReadOnly Property ItemOperations As ItemOperations
    Public ReadOnly Property Globals As Globals
    Public ReadOnly Property Solution As Solution
    Public ReadOnly Property AddIns As New AddIns()
    Public Property ActiveDocument As Document
    Public Property ActiveWindow As Window
    ''' <summary>Every address the browser was sent to, in order.</summary>
    Public ReadOnly Navigated As New List(Of String)
    ''' <summary>True while a compile runs.</summary>
    Public Building As Boolean
    ''' <summary>What the macro threw, if it failed.</summary>
    Public MacroError As Exception

    ''' <summary>globalsFile keeps the persisted globals from one run to the next.</summary>
    Public Sub New(ByVal globalsFile As String)
        Documents = New Documents(Me)
        OutputWindow = New OutputWindow(Me)
        Windows = New WindowList({OutputWindow.Window})
        Find = New Find(Me)
        ItemOperations = New ItemOperations(Me)
        Globals = New Globals(globalsFile)
        Solution = New Solution(Me)
    End Sub

    Public ReadOnly Property Application As Dte
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return GetType(Dte).Assembly.Location
        End Get
    End Property

    Public ReadOnly Property Edition As String
        Get
            ' Returns a fixed text, unlike Visual Studio, which names its installed edition.
            Return "Visual Studio stand-in"
        End Get
    End Property

    ''' <summary>The stand-in keeps its settings in the globals file's folder, not in a registry.</summary>
    Public ReadOnly Property RegistryRoot As String
        Get
            Return Path.GetDirectoryName(Path.GetFullPath(Globals.File))
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Return GetType(Dte).Assembly.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property LocaleID As Integer
        Get
            Return CultureInfo.CurrentUICulture.LCID
        End Get
    End Property

    Public ReadOnly Property Mode As EnvDTE.vsIDEMode
        Get
            ' Always returns design mode, whereas Visual Studio reports debug mode while a
            ' debugging session runs.
            Return EnvDTE.vsIDEMode.vsIDEModeDesign
        End Get
    End Property

    ''' <summary>Opens a file in the editor, or activates it when it is open already.</summary>
    Public Function Open(ByVal fileName As String) As Document
        fileName = Path.GetFullPath(fileName)
        Dim doc = Documents.List.FirstOrDefault(Function(d) d.FullName = fileName)
        If doc Is Nothing Then
            doc = New Document(Me, fileName, File.ReadAllText(fileName))
            Documents.List.Add(doc)
        End If
        doc.Activate()
        Return doc
    End Function

    ''' <summary>Build.Compile compiles the active document, which must belong to a loaded project.</summary>
    Public Sub ExecuteCommand(ByVal command As String, ByVal args As String)
        ' Any command other than Build.Compile throws, and args is ignored, unlike Visual Studio,
        ' which runs each command it has by name.
        If command <> "Build.Compile" Then Throw New ArgumentException("Command """ & command & """ is not available.")
        Dim item = If(ActiveDocument Is Nothing, Nothing, ActiveDocument.ProjectItem)
        If item Is Nothing Then Throw New InvalidOperationException("Command ""Build.Compile"" is not available.")
        ' No configuration is passed here, so g++ gets none of the project's preprocessor
        ' definitions.
        item.ContainingProject.VCProject.Compile(item.FullPath, True)
    End Sub

    ''' <summary>Saves every open document with unsaved changes.</summary>
    Public Sub SaveChanged()
        For Each doc In Documents.List
            If Not doc.Saved Then doc.Save("")
        Next
    End Sub
End Class

''' <summary>Edits made while it is open form one undo step in each document.</summary>
<StandInFor(GetType(EnvDTE.UndoContext))>
Public Class UndoContext
    Public Property IsOpen As Boolean
    ''' <summary>Tells one opening from the next.</summary>
    Public Property Id As Integer

    ''' <summary>
    ''' The name and strict arguments are ignored, whereas Visual Studio uses the name as the undo
    ''' step's description.
    ''' </summary>
    Public Sub Open(ByVal name As String, ByVal strict As Boolean)
        If IsOpen Then Throw New InvalidOperationException("an undo context is open already")
        IsOpen = True
        Id += 1
    End Sub

    Public Sub Close()
        IsOpen = False
    End Sub
End Class

<StandInFor(GetType(EnvDTE.Documents))>
Public Class Documents
    Private ReadOnly Host As Dte
    Public ReadOnly List As New List(Of Document)

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' kind and readOnly are ignored, so the file always opens as an editable document, unlike
    ''' Visual Studio, which honours a read-only request.
    ''' </summary>
    Public Function Open(ByVal path As String, ByVal kind As String, ByVal [readOnly] As Boolean) As Document
        Return Host.Open(path)
    End Function

    Public Sub CloseAll(ByVal save As EnvDTE.vsSaveChanges)
        For Each doc In List.ToArray()
            doc.Close(save)
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

<StandInFor(GetType(EnvDTE.Document))>
Public Class Document
    Private ReadOnly Host As Dte
    Public ReadOnly Property FullName As String
    Public ReadOnly Property TextDocument As TextDocument
    Public ReadOnly Property Window As Window

    Public Sub New(ByVal host As Dte, ByVal fullName As String, ByVal text As String)
        Me.Host = host
        Me.FullName = fullName
        TextDocument = New TextDocument(New TextBuffer(text, host.UndoContext), Me)
        TextDocument.Buffer.Saved = True
        Dim html = {".htm", ".html"}.Contains(IO.Path.GetExtension(fullName).ToLower())
        Window = New Window(host, Me, If(html, HTMLWindow.Kind, EnvDTE.Constants.vsDocumentKindText))
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FullName)
        End Get
    End Property

    Public ReadOnly Property Saved As Boolean
        Get
            Return TextDocument.Buffer.Saved
        End Get
    End Property

    Public Function [Object](ByVal modelKind As String) As Object
        ' modelKind is ignored, and the TextDocument comes back for every kind asked for.
        Return TextDocument
    End Function

    Public ReadOnly Property Selection As TextSelection
        Get
            Return TextDocument.Selection
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return Window
        End Get
    End Property

    Public ReadOnly Property Windows As WindowList
        Get
            Return New WindowList({Window})
        End Get
    End Property

    Public ReadOnly Property ProjectItem As ProjectItem
        Get
            Return Host.Solution.FindItem(FullName)
        End Get
    End Property

    Public Function Save(ByVal fileName As String) As EnvDTE.vsSaveStatus
        File.WriteAllText(If(fileName = "", FullName, fileName), TextDocument.Buffer.Text)
        TextDocument.Buffer.Saved = True
        Return EnvDTE.vsSaveStatus.vsSaveSucceeded
    End Function

    ''' <summary>Closes the document, saving unsaved changes as asked; the last other document becomes active.</summary>
    Public Sub Close(ByVal save As EnvDTE.vsSaveChanges)
        If Not Saved AndAlso (save = EnvDTE.vsSaveChanges.vsSaveChangesYes OrElse
            (save = EnvDTE.vsSaveChanges.vsSaveChangesPrompt AndAlso MsgBox("Save changes to " & Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes)) Then
            Me.Save("")
        End If
        Host.Documents.List.Remove(Me)
        If Host.ActiveDocument Is Me Then
            Host.ActiveDocument = Host.Documents.List.LastOrDefault()
            Host.ActiveWindow = If(Host.ActiveDocument Is Nothing, Nothing, Host.ActiveDocument.Window)
        End If
    End Sub

    Public Sub Activate()
        Host.ActiveDocument = Me
        Host.ActiveWindow = Window
    End Sub

    Public Function Undo() As Boolean
        Return TextDocument.Buffer.UndoStep()
    End Function
End Class

<StandInFor(GetType(EnvDTE.Windows))>
Public Class WindowList
    Private ReadOnly List As Window()

    Public Sub New(ByVal list As Window())
        Me.List = list
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Length
        End Get
    End Property

    ''' <summary>A window by its kind, or by its place counted from 1.</summary>
    Public Function Item(ByVal index As Object) As Window
        If TypeOf index Is String Then
            ' A string is matched only against the window's kind, not against its caption as
            ' Visual Studio also allows.
            Dim found = List.FirstOrDefault(Function(w) String.Equals(w.ObjectKind, CStr(index), StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ArgumentException("no window of kind " & CStr(index))
            Return found
        End If
        Return List(CInt(index) - 1)
    End Function
End Class

''' <summary>A document's window, or the Output window.</summary>
<StandInFor(GetType(EnvDTE.Window))>
Public Class Window
    Private ReadOnly Host As Dte
    Public ReadOnly Property Document As Document
    Public ReadOnly Property ObjectKind As String

    Public Sub New(ByVal host As Dte, ByVal document As Document, ByVal objectKind As String)
        Me.Host = host
        Me.Document = document
        Me.ObjectKind = objectKind
    End Sub

    Public ReadOnly Property [Object] As Object
        Get
            If Document Is Nothing Then Return Host.OutputWindow
            If ObjectKind = HTMLWindow.Kind Then Return New HTMLWindow(Document)
            Return New TextWindow(Document)
        End Get
    End Property

    Public ReadOnly Property Selection As Object
        Get
            If Document IsNot Nothing Then Return Document.Selection
            Return Host.OutputWindow.ActivePane.TextDocument.Selection
        End Get
    End Property

    Public Sub Activate()
        If Document IsNot Nothing Then Document.Activate() Else Host.ActiveWindow = Me
    End Sub
End Class

<StandInFor(GetType(EnvDTE.TextWindow))>
Public Class TextWindow
    Private ReadOnly Document As Document

    Public Sub New(ByVal document As Document)
        Me.Document = document
    End Sub

    Public ReadOnly Property Selection As TextSelection
        Get
            Return Document.Selection
        End Get
    End Property
End Class

''' <summary>The HTML editor's window; its current tab is the source view.</summary>
<StandInFor(GetType(EnvDTE.HTMLWindow))>
Public Class HTMLWindow
    Public Const Kind As String = "{57312C73-6202-49E9-B1E1-40EA1A6DC1F6}"
    Private ReadOnly Document As Document

    Public Sub New(ByVal document As Document)
        Me.Document = document
    End Sub

    Public ReadOnly Property CurrentTabObject As Object
        Get
            Return New TextWindow(Document)
        End Get
    End Property
End Class

<StandInFor(GetType(EnvDTE.OutputWindow))>
Public Class OutputWindow
    Public ReadOnly Property Window As Window
    Public ReadOnly Property OutputWindowPanes As OutputWindowPanes
    Public Property ActivePane As OutputWindowPane

    Public Sub New(ByVal host As Dte)
        Window = New Window(host, Nothing, EnvDTE.Constants.vsWindowKindOutput)
        OutputWindowPanes = New OutputWindowPanes(Me)
        ActivePane = OutputWindowPanes.Add("Build")
    End Sub
End Class

<StandInFor(GetType(EnvDTE.OutputWindowPanes))>
Public Class OutputWindowPanes
    Private ReadOnly Owner As OutputWindow
    Public ReadOnly List As New List(Of OutputWindowPane)

    Public Sub New(ByVal owner As OutputWindow)
        Me.Owner = owner
    End Sub

    ''' <summary>A pane by its name, or by its place counted from 1; an unknown name throws.</summary>
    Public Function Item(ByVal index As Object) As OutputWindowPane
        If TypeOf index Is String Then
            Dim pane = List.FirstOrDefault(Function(p) p.Name = CStr(index))
            If pane Is Nothing Then Throw New ArgumentException("no Output pane named " & CStr(index))
            Return pane
        End If
        Return List(CInt(index) - 1)
    End Function

    Public Function Add(ByVal name As String) As OutputWindowPane
        Dim pane As New OutputWindowPane(Owner, name)
        List.Add(pane)
        Return pane
    End Function

    Public Function GetEnumerator() As IEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

<StandInFor(GetType(EnvDTE.OutputWindowPane))>
Public Class OutputWindowPane
    Private ReadOnly Owner As OutputWindow
    Public ReadOnly Property Name As String
    Public ReadOnly Property TextDocument As TextDocument

    Public Sub New(ByVal owner As OutputWindow, ByVal name As String)
        Me.Owner = owner
        Me.Name = name
        TextDocument = New TextDocument(New TextBuffer("", Nothing), Nothing)
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return TextDocument.Buffer.Text
        End Get
    End Property

    ''' <summary>Nothing, which reaches the host as a null string, writes nothing.</summary>
    Public Sub OutputString(ByVal text As String)
        TextDocument.Buffer.Edit(Me.Text.Length, 0, If(text, ""))
    End Sub

    Public Sub Clear()
        TextDocument.Buffer.Edit(0, Text.Length, "")
    End Sub

    Public Sub Activate()
        Owner.ActivePane = Me
    End Sub
End Class

<StandInFor(GetType(EnvDTE.ItemOperations))>
Public Class ItemOperations
    Private ReadOnly Host As Dte

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    Public Function OpenFile(ByVal fileName As String, ByVal viewKind As String) As Window
        ' viewKind is ignored, and the file opens in its single document window whatever view was
        ' asked for.
        Return Host.Open(fileName).Window
    End Function

    ''' <summary>The stand-in has no browser: it records the address.</summary>
    Public Function Navigate(ByVal url As String, ByVal options As EnvDTE.vsNavigateOptions) As Window
        Host.Navigated.Add(url)
        Return Nothing
    End Function
End Class

''' <summary>Named values; those set to persist are kept in a file, name and value on a line, for the next run.</summary>
<StandInFor(GetType(EnvDTE.Globals))>
Public Class Globals
    Public ReadOnly File As String
    Private ReadOnly Values As New Dictionary(Of String, Object)
    Private ReadOnly Persisting As New HashSet(Of String)

    Public Sub New(ByVal file As String)
        Me.File = file
        If IO.File.Exists(file) Then
            For Each line In IO.File.ReadAllLines(file)
                Dim parts = line.Split({ControlChars.Tab}, 2)
                Values(parts(0)) = parts(1)
                Persisting.Add(parts(0))
            Next
        End If
    End Sub

    Public ReadOnly Property VariableExists(ByVal name As String) As Boolean
        Get
            Return Values.ContainsKey(name)
        End Get
    End Property

    Public Property VariableValue(ByVal name As String) As Object
        Get
            Return Values(name)
        End Get
        Set(ByVal value As Object)
            Values(name) = value
            Keep()
        End Set
    End Property

    Public Property VariablePersists(ByVal name As String) As Boolean
        Get
            Return Persisting.Contains(name)
        End Get
        Set(ByVal value As Boolean)
            If value Then Persisting.Add(name) Else Persisting.Remove(name)
            Keep()
        End Set
    End Property

    Private Sub Keep()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(File)))
        IO.File.WriteAllLines(File, Persisting.Where(AddressOf Values.ContainsKey).Select(Function(n) n & ControlChars.Tab & CStr(Values(n))))
    End Sub
End Class

''' <summary>Finds or replaces within the active document's selection.</summary>
<StandInFor(GetType(EnvDTE.Find))>
Public Class Find
    Private ReadOnly Host As Dte
    Public Property Action As EnvDTE.vsFindAction
    Public Property FindWhat As String = ""
    Public Property ReplaceWith As String = ""
    ''' <summary>
    ''' Execute never reads Target, MatchInHiddenText or PatternSyntax, so a search never reaches
    ''' other documents and never uses regular expressions, as it can in Visual Studio.
    ''' </summary>
    Public Property Target As EnvDTE.vsFindTarget
    Public Property MatchCase As Boolean
    Public Property MatchWholeWord As Boolean
    Public Property Backwards As Boolean
    Public Property MatchInHiddenText As Boolean
    Public Property PatternSyntax As EnvDTE.vsFindPatternSyntax

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    ''' <summary>
    ''' Find selects the first match, or the last one backwards; replace-all replaces every match
    ''' as one undo step. The pattern is literal.
    ''' </summary>
    Public Function Execute() As EnvDTE.vsFindResult
        ' Only the active document's selection is searched, where Visual Studio would search as
        ' Target directs; with no active document this line throws.
        Dim sel = Host.ActiveDocument.Selection
        Dim text = sel.Buffer.Text
        Dim last = Math.Max(sel.Anchor.Offset, sel.Active.Offset)
        Dim comparison = If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim hits As New List(Of Integer)
        Dim p = text.IndexOf(FindWhat, Math.Min(sel.Anchor.Offset, sel.Active.Offset), comparison)
        While p >= 0 AndAlso p + FindWhat.Length <= last
            If Not MatchWholeWord OrElse Not (IsWord(text, p) AndAlso IsWord(text, p - 1) OrElse
                IsWord(text, p + FindWhat.Length - 1) AndAlso IsWord(text, p + FindWhat.Length)) Then
                hits.Add(p)
                p += FindWhat.Length - 1
            End If
            p = text.IndexOf(FindWhat, p + 1, comparison)
        End While
        If hits.Count = 0 Then Return EnvDTE.vsFindResult.vsFindResultNotFound
        If Action = EnvDTE.vsFindAction.vsFindActionReplaceAll Then
            For i = hits.Count - 1 To 0 Step -1
                sel.Buffer.Edit(hits(i), FindWhat.Length, ReplaceWith, joinStep:=i < hits.Count - 1)
            Next
            Return EnvDTE.vsFindResult.vsFindResultReplaced
        End If
        Dim hit = If(Backwards, hits.Last(), hits.First())
        sel.SelectRange(hit, hit + FindWhat.Length)
        Return EnvDTE.vsFindResult.vsFindResultFound
    End Function

    Private Shared Function IsWord(ByVal text As String, ByVal p As Integer) As Boolean
        Return p >= 0 AndAlso p < text.Length AndAlso (Char.IsLetterOrDigit(text(p)) OrElse text(p) = "_"c)
    End Function
End Class

''' <summary>The stand-in has no add-ins.</summary>
<StandInFor(GetType(EnvDTE.AddIns))>
Public Class AddIns
    Public ReadOnly Property Count As Integer
        Get
            Return 0
        End Get
    End Property
End Class

''' <summary>
''' The site the host hands the macros' _Startup: DTE, and one event source for each name; the
''' stand-in raises no events.
''' </summary>
Public Class Site
    Implements Microsoft.Vsa.IVsaSite
    Private ReadOnly Host As Dte
    Private ReadOnly Sources As New Dictionary(Of String, Object)
    Private Shared ReadOnly SourceTypes As New Dictionary(Of String, Type) From {
        {"DTEEvents", GetType(EnvDTE.DTEEvents)}, {"DocumentEvents", GetType(EnvDTE.DocumentEvents)},
        {"WindowEvents", GetType(EnvDTE.WindowEvents)}, {"TaskListEvents", GetType(EnvDTE.TaskListEvents)},
        {"FindEvents", GetType(EnvDTE.FindEvents)}, {"OutputWindowEvents", GetType(EnvDTE.OutputWindowEvents)},
        {"SelectionEvents", GetType(EnvDTE.SelectionEvents)}, {"BuildEvents", GetType(EnvDTE.BuildEvents)},
        {"SolutionEvents", GetType(EnvDTE.SolutionEvents)}, {"SolutionItemsEvents", GetType(EnvDTE.ProjectItemsEvents)},
        {"MiscFilesEvents", GetType(EnvDTE.ProjectItemsEvents)}, {"DebuggerEvents", GetType(EnvDTE.DebuggerEvents)}}

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
        If Not SourceTypes.ContainsKey(eventSourceName) Then Return Nothing
        If Not Sources.ContainsKey(eventSourceName) Then Sources(eventSourceName) = Wrap(New Object(), SourceTypes(eventSourceName))
        Return Sources(eventSourceName)
    End Function

    Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
        Return If(name = "DTE", Wrap(Host), Nothing)
    End Function
End Class

End Namespace
