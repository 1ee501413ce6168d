' Part of the Visual Studio stand-in: a solution and its C++ projects, read from the .sln file
' and the .vcxproj files it names; files compiled by g++ (syntax only); and a code model read
' from a document's text.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace VsStandIn

<StandInFor(GetType(EnvDTE.Solution))>
Public Class Solution
    Private ReadOnly Host As Dte
    Public Property FullName As String = ""
    Public ReadOnly Property Projects As New Projects()

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    ''' <summary>Loads the C++ projects the solution names.</summary>
    Public Sub Open(ByVal fileName As String)
        FullName = Path.GetFullPath(fileName)
        ' Only entries that name a .vcxproj file are loaded, and other projects in the solution
        ' are skipped, whereas Visual Studio loads them all.
        For Each m As Match In Regex.Matches(File.ReadAllText(FullName), "^Project\(""[^""]*""\)\s*=\s*""([^""]*)""\s*,\s*""([^""]*\.vcxproj)""", RegexOptions.Multiline)
            Projects.List.Add(New Project(Host, m.Groups(1).Value, Path.Combine(Path.GetDirectoryName(FullName), m.Groups(2).Value.Replace("\"c, "/"c))))
        Next
    End Sub

    Public ReadOnly Property SolutionBuild As SolutionBuild
        Get
            Return New SolutionBuild(Host)
        End Get
    End Property

    ''' <summary>The project item of a file in a loaded project, or Nothing.</summary>
    Public Function FindItem(ByVal fullName As String) As ProjectItem
        For Each p In Projects.List
            Dim file = p.VCProject.Files.List.FirstOrDefault(Function(f) f.FullPath = fullName)
            If file IsNot Nothing Then Return New ProjectItem(p, file.Name, file.FullPath)
        Next
        Return Nothing
    End Function
End Class

''' <summary>In progress while a compile runs.</summary>
<StandInFor(GetType(EnvDTE.SolutionBuild))>
Public Class SolutionBuild
    Private ReadOnly Host As Dte

    Public Sub New(ByVal host As Dte)
        Me.Host = host
    End Sub

    Public ReadOnly Property BuildState As EnvDTE.vsBuildState
        Get
            ' A build that never ran reports Done, not the not-started state Visual Studio reports
            ' before any build.
            Return If(Host.Building, EnvDTE.vsBuildState.vsBuildStateInProgress, EnvDTE.vsBuildState.vsBuildStateDone)
        End Get
    End Property
End Class

<StandInFor(GetType(EnvDTE.Projects))>
Public Class Projects
    Public ReadOnly List As New List(Of Project)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As Project
        ' Only a number is accepted, whereas Visual Studio also finds a project by its unique
        ' name.
        Return List(CInt(index) - 1)
    End Function
End Class

<StandInFor(GetType(EnvDTE.Project))>
Public Class Project
    Public ReadOnly Host As Dte
    Public ReadOnly Property Name As String
    Public ReadOnly Property VCProject As VCProject

    ''' <summary>
    ''' Reads the configurations with the preprocessor definitions of their ItemDefinitionGroup, and
    ''' the ClCompile and ClInclude files with the configurations that exclude them.
    ''' </summary>
    Public Sub New(ByVal host As Dte, ByVal name As String, ByVal fileName As String)
        Me.Host = host
        Me.Name = name
        Dim xml = XDocument.Load(fileName)
        Dim ns = xml.Root.Name.Namespace
        Dim configurations = xml.Descendants(ns + "ProjectConfiguration").Select(Function(c) c.Attribute("Include").Value).ToList()
        VCProject = New VCProject(Me, Path.GetDirectoryName(Path.GetFullPath(fileName)), configurations)
        ' An element without a Condition applies to every configuration.
        Dim appliesTo = Function(e As XElement, c As String) e.Attribute("Condition") Is Nothing OrElse e.Attribute("Condition").Value.Contains("'" & c & "'")
        For Each c In configurations
            ' Definitions come only from ItemDefinitionGroup text: property macros stay as written
            ' and inherited values are dropped, while MSBuild would expand both.
            VCProject.Defines(c) = xml.Descendants(ns + "ItemDefinitionGroup").Where(Function(g) appliesTo(g, c)).
                SelectMany(Function(g) g.Descendants(ns + "PreprocessorDefinitions")).SelectMany(Function(d) d.Value.Split(";"c)).
                Select(Function(d) d.Trim()).Where(Function(d) d <> "" AndAlso Not d.StartsWith("%(")).ToArray()
        Next
        For Each item In xml.Descendants().Where(Function(e) (e.Name = ns + "ClCompile" OrElse e.Name = ns + "ClInclude") AndAlso e.Attribute("Include") IsNot Nothing)
            Dim excluded = configurations.Where(Function(c) item.Elements(ns + "ExcludedFromBuild").Any(
                Function(x) x.Value.Trim().ToLower() = "true" AndAlso appliesTo(x, c)))
            VCProject.Files.List.Add(New VCFile(VCProject, Path.GetFullPath(Path.Combine(VCProject.ProjectDirectory, item.Attribute("Include").Value.Replace("\"c, "/"c))), excluded))
        Next
    End Sub

    Public ReadOnly Property [Object] As Object
        Get
            Return VCProject
        End Get
    End Property

    ''' <summary>The project's files, each under a filter item for each folder of its path in the project.</summary>
    Public ReadOnly Property ProjectItems As ProjectItems
        Get
            Dim top As New ProjectItems()
            For Each file In VCProject.Files.List
                Dim items = top
                Dim folders = If(file.FullPath.StartsWith(VCProject.ProjectDirectory), file.FullPath.Substring(VCProject.ProjectDirectory.Length), file.Name).Split("/"c)
                For Each folder In folders.Take(folders.Length - 1)
                    Dim filter = items.List.FirstOrDefault(Function(i) i.Name = folder AndAlso i.FullPath Is Nothing)
                    If filter Is Nothing Then
                        filter = New ProjectItem(Me, folder, Nothing)
                        items.List.Add(filter)
                    End If
                    items = filter.ProjectItems
                Next
                items.List.Add(New ProjectItem(Me, file.Name, file.FullPath))
            Next
            Return top
        End Get
    End Property
End Class

<StandInFor(GetType(EnvDTE.ProjectItems))>
Public Class ProjectItems
    Public ReadOnly List As New List(Of ProjectItem)

    Public Function GetEnumerator() As IEnumerator
        Return List.GetEnumerator()
    End Function
End Class

''' <summary>A file of a project, or a filter item (FullPath Nothing) standing for a folder.</summary>
<StandInFor(GetType(EnvDTE.ProjectItem))>
Public Class ProjectItem
    Public ReadOnly Property ContainingProject As Project
    Public ReadOnly Property Name As String
    Public ReadOnly Property FullPath As String
    Public ReadOnly Property ProjectItems As New ProjectItems()

    Public Sub New(ByVal project As Project, ByVal name As String, ByVal fullPath As String)
        ContainingProject = project
        Me.Name = name
        Me.FullPath = fullPath
    End Sub

    ''' <summary>
    ''' index is ignored, and the one path is returned for every index.
    ''' </summary>
    Public ReadOnly Property FileNames(ByVal index As Short) As String
        Get
            Return FullPath
        End Get
    End Property

    ''' <summary>Read from the open document's text, or else from the file.</summary>
    Public ReadOnly Property FileCodeModel As FileCodeModel
        Get
            If FullPath Is Nothing Then Return Nothing
            Dim doc = ContainingProject.Host.Documents.List.FirstOrDefault(Function(d) d.FullName = FullPath)
            Return New FileCodeModel(If(doc Is Nothing, File.ReadAllText(FullPath), doc.TextDocument.Buffer.Text))
        End Get
    End Property
End Class

<StandInFor(GetType(Microsoft.VisualStudio.VCProjectEngine.VCProject))>
Public Class VCProject
    Public ReadOnly Project As Project
    Public ReadOnly Configurations As List(Of String)
    ''' <summary>Each configuration's preprocessor definitions.</summary>
    Public ReadOnly Defines As New Dictionary(Of String, String())
    Public ReadOnly Property ProjectDirectory As String
    Public ReadOnly Property Files As New VCCollection(Of VCFile)

    Public Sub New(ByVal project As Project, ByVal directory As String, ByVal configurations As List(Of String))
        Me.Project = project
        Me.Configurations = configurations
        ProjectDirectory = directory & "/"
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Project.Name
        End Get
    End Property

    Public Function CanAddFile(ByVal file As String) As Boolean
        Return Not Files.List.Any(Function(f) f.FullPath = Path.GetFullPath(file))
    End Function

    Public Function AddFile(ByVal file As String) As VCFile
        Dim added As New VCFile(Me, Path.GetFullPath(file), {})
        Files.List.Add(added)
        Return added
    End Function

    ''' <summary>
    ''' Compiles a file as Visual Studio does: changed documents are saved and the Build pane is
    ''' cleared first; g++ checks the file, with the configuration's definitions when one is given,
    ''' and the pane gets its output and the closing count. A compile asked for while one runs
    ''' throws.
    ''' </summary>
    Public Sub Compile(ByVal fileName As String, ByVal wait As Boolean, Optional ByVal configuration As String = Nothing)
        Dim host = Project.Host
        If host.Building Then Throw New InvalidOperationException("A build is already running.")
        host.SaveChanged()
        Dim pane = host.OutputWindow.OutputWindowPanes.Item("Build")
        pane.Clear()
        host.Building = True
        Dim work =
            Sub()
                Try
                    Dim definitions = If(configuration Is Nothing, New String() {}, Defines(configuration)).Select(Function(d) " -D""" & d & """")
                    ' g++ with -fsyntax-only stands in for the MSVC compiler, so no object file is
                    ' produced, and MSVC-only code can give errors that Visual Studio would not.
                    Dim gcc As New ProcessStartInfo("g++", "-fsyntax-only" & String.Concat(definitions) & " -I """ & ProjectDirectory & """ """ & fileName & """") With {
                        .UseShellExecute = False, .RedirectStandardError = True}
                    Using compiler = Process.Start(gcc)
                        Dim output = compiler.StandardError.ReadToEnd()
                        compiler.WaitForExit()
                        Dim errors = Regex.Matches(output, ": (fatal )?error:").Count
                        If compiler.ExitCode <> 0 AndAlso errors = 0 Then errors = 1
                        pane.OutputString(output & Name & " - " & errors & " error(s), " & Regex.Matches(output, ": warning:").Count & " warning(s)" & vbCrLf)
                    End Using
                Finally
                    host.Building = False
                End Try
            End Sub
        If wait Then work() Else Threading.Tasks.Task.Run(work)
    End Sub
End Class

''' <summary>Items counted from 1, or found by name (a file's also by its full path).</summary>
<StandInFor(GetType(Microsoft.VisualStudio.VCProjectEngine.IVCCollection))>
Public Class VCCollection(Of T)
    Public ReadOnly List As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Item(ByVal index As Object) As Object
        If TypeOf index Is String Then
            Return List.FirstOrDefault(Function(i) CObj(i).Name = index OrElse (TypeOf i Is VCFile AndAlso CObj(i).FullPath = index))
        End If
        Return List(CInt(index) - 1)
    End Function
End Class

<StandInFor(GetType(Microsoft.VisualStudio.VCProjectEngine.VCFile))>
Public Class VCFile
    Public ReadOnly Project As VCProject
    Public ReadOnly Property FullPath As String
    Public ReadOnly Property FileConfigurations As New VCCollection(Of VCFileConfiguration)

    Public Sub New(ByVal project As VCProject, ByVal fullPath As String, ByVal excluded As IEnumerable(Of String))
        Me.Project = project
        Me.FullPath = fullPath
        For Each c In project.Configurations
            FileConfigurations.List.Add(New VCFileConfiguration(Me, c, excluded.Contains(c)))
        Next
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileName(FullPath)
        End Get
    End Property

    ''' <summary>Takes the file out of the project; the file stays on disk.</summary>
    Public Sub Remove()
        Project.Files.List.Remove(Me)
    End Sub
End Class

<StandInFor(GetType(Microsoft.VisualStudio.VCProjectEngine.VCFileConfiguration))>
Public Class VCFileConfiguration
    Private ReadOnly File As VCFile
    Public ReadOnly Property Name As String
    Public ReadOnly Property ExcludedFromBuild As Boolean

    Public Sub New(ByVal file As VCFile, ByVal name As String, ByVal excludedFromBuild As Boolean)
        Me.File = file
        Me.Name = name
        Me.ExcludedFromBuild = excludedFromBuild
    End Sub

    ''' <summary>
    ''' forceBuild is ignored, and every call compiles the file.
    ''' </summary>
    Public Sub Compile(ByVal forceBuild As Boolean, ByVal waitOnBuild As Boolean)
        File.Project.Compile(File.FullPath, waitOnBuild, Name)
    End Sub
End Class

<StandInFor(GetType(EnvDTE.FileCodeModel))>
Public Class FileCodeModel
    Public ReadOnly Property CodeElements As CodeElements

    ''' <summary>
    ''' Reads namespaces, classes, structs, and functions with their parameters, nested by braces;
    ''' comments, literals and preprocessor lines are left out, and function bodies are skipped.
    ''' </summary>
    Public Sub New(ByVal text As String)
        text = Regex.Replace(text, "//[^\r\n]*|/\*.*?\*/|""(\\.|[^""\\])*""|'(\\.|[^'\\])*'|^[ \t]*#[^\r\n]*", " ", RegexOptions.Singleline Or RegexOptions.Multiline)
        Dim file As New CodeElement("", EnvDTE.vsCMElement.vsCMElementNamespace)
        ' One entry for each open brace: the element it opens, or Nothing for a block whose contents are skipped.
        Dim open As New Stack(Of CodeElement)
        open.Push(file)
        Dim header As New Text.StringBuilder()
        For Each c In text
            If c = "{"c OrElse c = ";"c OrElse c = "}"c Then
                Dim scope = open.Peek()
                Dim element = If(scope Is Nothing OrElse c = "}"c, Nothing, CodeElement.Declared(header.ToString(), scope, c = "{"c))
                If element IsNot Nothing Then scope.Members.List.Add(element)
                If c = "{"c Then open.Push(If(element IsNot Nothing AndAlso element.Kind <> EnvDTE.vsCMElement.vsCMElementFunction, element, Nothing))
                If c = "}"c AndAlso open.Count > 1 Then open.Pop()
                header.Clear()
            Else
                header.Append(c)
            End If
        Next
        CodeElements = file.Members
    End Sub
End Class

<StandInFor(GetType(EnvDTE.CodeElements))>
Public Class CodeElements
    Public ReadOnly List As New List(Of CodeElement)

    Public Function GetEnumerator() As IEnumerator
        Return List.Select(Function(e) Wrap(e, e.Interfaces())).GetEnumerator()
    End Function
End Class

''' <summary>A namespace, class, struct, function or parameter, made the proxy of the interfaces of its kind.</summary>
Public Class CodeElement
    Public ReadOnly Property FullName As String
    Public ReadOnly Property Kind As EnvDTE.vsCMElement
    Public ReadOnly Property Members As New CodeElements()

    Public Sub New(ByVal fullName As String, ByVal kind As EnvDTE.vsCMElement)
        Me.FullName = fullName
        Me.Kind = kind
    End Sub

    Public ReadOnly Property Parameters As CodeElements
        Get
            ' Parameters and Members are the same list, which for a function holds its parameters.
            Return Members
        End Get
    End Property

    Public Function Interfaces() As Type()
        Select Case Kind
            Case EnvDTE.vsCMElement.vsCMElementNamespace : Return {GetType(EnvDTE.CodeNamespace), GetType(EnvDTE.CodeElement)}
            Case EnvDTE.vsCMElement.vsCMElementClass : Return {GetType(EnvDTE.CodeClass), GetType(EnvDTE.CodeType), GetType(EnvDTE.CodeElement)}
            Case EnvDTE.vsCMElement.vsCMElementStruct : Return {GetType(EnvDTE.CodeStruct), GetType(EnvDTE.CodeType), GetType(EnvDTE.CodeElement)}
            Case EnvDTE.vsCMElement.vsCMElementFunction : Return {GetType(EnvDTE.CodeFunction), GetType(EnvDTE.CodeElement)}
            Case Else : Return {GetType(EnvDTE.CodeParameter), GetType(EnvDTE.CodeElement)}
        End Select
    End Function

    ''' <summary>The element a declaration ending in "{" (a block) or ";" declares in scope, or Nothing.</summary>
    Public Shared Function Declared(ByVal header As String, ByVal scope As CodeElement, ByVal block As Boolean) As CodeElement
        header = Regex.Replace(header, "\b(public|private|protected)\s*:(?!:)", " ").Trim()
        Dim prefix = If(scope.FullName = "", "", scope.FullName & "::")
        Dim m = Regex.Match(header, "^namespace\s+(\w+)$")
        If block AndAlso m.Success Then Return New CodeElement(prefix & m.Groups(1).Value, EnvDTE.vsCMElement.vsCMElementNamespace)
        m = Regex.Match(header, "^(?:template\s*<[^(]*>\s*)?(class|struct)\s+(?:\w+\s+)*(\w+)\s*(?::[^(]*)?$")
        If block AndAlso m.Success Then
            Return New CodeElement(prefix & m.Groups(2).Value, If(m.Groups(1).Value = "class", EnvDTE.vsCMElement.vsCMElementClass, EnvDTE.vsCMElement.vsCMElementStruct))
        End If
        m = Regex.Match(header, "^([^=()]*?)(~?\w+(?:::~?\w+)*)\s*\(([^()]*)\)")
        If Not m.Success OrElse Regex.IsMatch(m.Groups(2).Value, "^(if|for|while|switch|return|sizeof)$") Then Return Nothing
        Dim found As New CodeElement(prefix & m.Groups(2).Value, EnvDTE.vsCMElement.vsCMElementFunction)
        For Each parameter In m.Groups(3).Value.Split(","c).Select(Function(p) p.Split("="c)(0).Trim()).Where(Function(p) p <> "" AndAlso p <> "void")
            found.Members.List.Add(New CodeElement(Regex.Match(parameter, "(\w+)\s*(\[[^\]]*\])?$").Groups(1).Value, EnvDTE.vsCMElement.vsCMElementParameter))
        Next
        Return found
    End Function
End Class

End Namespace
