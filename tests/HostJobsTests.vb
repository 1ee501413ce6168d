Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices
Imports Xunit

''' <summary>The host's start and stop, and the macros that report or send the browser somewhere.</summary>
Public Class HostJobsTests
    ''' <summary>
    ''' Each step has its own assert afterwards: setting the site, setting the title, pushing the
    ''' host into the library, then starting. The asserts after Shutdown check that the same shared
    ''' fields are cleared again.
    ''' </summary>
    <Fact>
    Public Sub StartupWiresTheSiteAndShutdownReleasesIt()
        Dim startup As New JalbeNix._Startup()
        ' MakeFolder is called with no files, so it only supplies a new empty temporary folder,
        ' and each test gets its own globals path.
        startup.SetSite(New VsStandIn.Site(New VsStandIn.Dte(Path.Combine(MakeFolder(), "globals.txt"))))
        startup.SetTitle("Macros")
        startup.PushVBHostIntoLibrary()
        startup.Startup()
        ' HostServices.VBHost is a shared slot in the VB runtime; after PushVBHostIntoLibrary it
        ' must be this very startup object, answering with the title set above and no parent
        ' window.
        Assert.Same(startup, HostServices.VBHost)
        Assert.Equal("Macros", HostServices.VBHost.GetWindowTitle())
        Assert.Null(HostServices.VBHost.GetParentWindow())
        ' Startup fills the shared DTE and event fields from the site's sources; because these
        ' fields are module-level, they outlive the startup object.
        Assert.NotNull(JalbeNix._ApplicationObjects.DTE.Documents)
        Assert.NotNull(JalbeNix.EnvironmentEvents.DTEEvents)
        Assert.NotNull(JalbeNix.EnvironmentEvents.MiscFilesEvents)
        Assert.NotNull(JalbeNix.EnvironmentEvents.DebuggerEvents)

        startup.Shutdown()
        ' SolutionItemsEvents is checked only here, so Shutdown must clear fields beyond those
        ' checked after start.
        Assert.Null(startup.m_pSite)
        Assert.Null(JalbeNix._ApplicationObjects.DTE)
        Assert.Null(JalbeNix.EnvironmentEvents.DTEEvents)
        Assert.Null(JalbeNix.EnvironmentEvents.SolutionItemsEvents)
        Assert.Null(JalbeNix.EnvironmentEvents.DebuggerEvents)
    End Sub

    ''' <summary>A site without event sources, as a host might hand in.</summary>
    Private Class SiteWithoutEvents
        Implements Microsoft.Vsa.IVsaSite
        ''' <summary>
        ''' Every event source comes back as Nothing, which is how this site hands Startup missing
        ''' sources.
        ''' </summary>
        Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
            Return Nothing
        End Function
        ''' <summary>
        ''' Globals still come from a full VsStandIn site, so only the event sources are missing.
        ''' </summary>
        Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
            Return New VsStandIn.Site(New VsStandIn.Dte(Path.Combine(MakeFolder(), "globals.txt"))).GetGlobalInstance(name)
        End Function
    End Class

    <Fact>
    Public Sub StartupLeavesTheFieldOfAMissingSourceAlone()
        ' The first start, on a full site, fills FindEvents; the second start, whose site returns
        ' Nothing for every source, must leave that shared field as it was instead of writing
        ' Nothing over it.
        Dim first As New JalbeNix._Startup()
        first.SetSite(New VsStandIn.Site(New VsStandIn.Dte(Path.Combine(MakeFolder(), "globals.txt"))))
        first.Startup()
        Dim events = JalbeNix.EnvironmentEvents.FindEvents
        Dim second As New JalbeNix._Startup()
        second.SetSite(New SiteWithoutEvents())
        second.Startup()
        Assert.Same(events, JalbeNix.EnvironmentEvents.FindEvents)
        second.Shutdown()
    End Sub

    <Fact>
    Public Sub VSInfoReportsToItsPaneAndABox()
        ' The run reads these process variables: RAGE_DIR is removed, so the report prints it as
        ' NOT SET!!!, and Path is printed last.
        Environment.SetEnvironmentVariable("Path", "/opt/tools/bin")
        Environment.SetEnvironmentVariable("RAGE_DIR", Nothing)
        Environment.SetEnvironmentVariable("BUILD_FOLDER", "/builds")
        ' No answers are given, so the one box the macro shows is clicked with OK.
        Dim host = RunMacro("JalbeNix.Misc.VSInfo", {})
        Dim report = host.OutputWindow.OutputWindowPanes.Item("Tools Report").Text
        Assert.Contains("Name = " & host.FullName & vbLf & "Edition = Visual Studio stand-in" & vbLf, report)
        Assert.Contains("RAGE_DIR = NOT SET!!!" & vbLf & "BUILD_FOLDER = /builds" & vbLf, report)
        Assert.EndsWith("Path = /opt/tools/bin" & vbLf, report)
        ' Dialogs records titles, and an entry gets text after the title only for a box with a
        ' text box, so this entry is the bare title.
        Assert.Equal({"Visual Studio Information"}, Dialogs)
    End Sub

    <Fact>
    Public Sub FixedPagesSendTheBrowserToTheirAddresses()
        For Each page In {"RStarWiki|http://wiki.example/wiki/index.php?title=Main_Page",
                          "BuildMachineBetaPS3|http://buildps3.example/autobuild/1236004lastBuildProjectBeta.html",
                          "BuildMachineBeta360|http://build360.example/autobuild/1236004lastBuildProjectBeta.html",
                          "BBCNews|http://www.bbc.co.uk/news/"}
            ' Each entry is macro name and expected address joined by a bar; parts(0) is the macro
            ' in the www module and parts(1) the address.
            Dim parts = page.Split("|"c)
            Assert.Equal({parts(1)}, RunMacro("JalbeNix.www." & parts(0), {}).Navigated)
        Next
    End Sub

    <Fact>
    Public Sub SearchesSendTheSelectedTextEncoded()
        ' The file's one line is "call load_mesh(a & b) now". Selecting 1,6 to 1,22 covers columns
        ' 6 to 21, "load_mesh(a & b)", whose spaces are encoded as + and & as %26.
        Dim file = Path.Combine(MakeFolder("a.cpp", "call load_mesh(a & b) now"), "a.cpp")
        Assert.Equal({"http://www.google.com/search?q=load_mesh(a+%26+b)"},
                     RunMacro("JalbeNix.www.SearchGoogleForSelectedText", {}, "--open", file, "--select", "1,6,1,22").Navigated)
        ' With only a caret at column 9, inside "load_mesh", the word under the caret is searched,
        ' with the site filter's colon encoded as %3A.
        Assert.Equal({"http://www.google.com/search?hl=en&q=site%3Amsdn.microsoft.com+load_mesh"},
                     RunMacro("JalbeNix.www.SearchMSDNViaGoogleForSelectedText", {}, "--open", file, "--caret", "1,9").Navigated)
    End Sub

    <Fact>
    Public Sub SearchesReadTheOutputPaneAndTheHtmlEditorAndSkipShortText()
        Dim folder = MakeFolder("log.txt", "error in mesh.cpp", "page.htm", "<p>texture</p>", "a.cpp", "x = ab")
        ' With --output the text comes from the output pane. Column 12 of "error in mesh.cpp"
        ' falls in "mesh" (columns 10 to 13), and the word stops at the dot.
        Assert.Equal({"http://www.google.com/search?q=mesh"},
                     RunMacro("JalbeNix.www.SearchGoogleForSelectedText", {}, "--open", Path.Combine(folder, "log.txt"), "--output", "--caret", "1,12").Navigated)
        ' In the HTML file, column 5 falls in "texture" (columns 4 to 10), and the search gets the
        ' word without the tags.
        Assert.Equal({"http://www.google.com/search?q=texture"},
                     RunMacro("JalbeNix.www.SearchGoogleForSelectedText", {}, "--open", Path.Combine(folder, "page.htm"), "--caret", "1,5").Navigated)
        ' Column 6 of "x = ab" is the "b" of "ab", a two-letter word, so nothing is searched and
        ' Navigated stays empty.
        Assert.Empty(RunMacro("JalbeNix.www.SearchGoogleForSelectedText", {}, "--open", Path.Combine(folder, "a.cpp"), "--caret", "1,6").Navigated)
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsTheMacroAndTheHostGoesOn()
        ' Ending the run from inside the macro must not leave an error on the host, and the shared
        ' DTE is Nothing afterwards.
        Dim host = RunMacro("JalbeNix._Utility.StopDebugging", {})
        Assert.Null(host.MacroError)
        Assert.Null(JalbeNix._ApplicationObjects.DTE)
    End Sub

    <Fact>
    Public Sub AddCppWritesTheFixedFile()
        ' The macro writes to this fixed path, so the file is deleted first to prove this run
        ' wrote it and deleted again so nothing is left; the expected text ends in the platform
        ' newline.
        Dim file = "X:\createdFile1.cpp"
        IO.File.Delete(file)
        RunMacro("JalbeNix.HeaderTools.AddCpp", {})
        Assert.Equal("Complete Bollocks" & Environment.NewLine, IO.File.ReadAllText(file))
        IO.File.Delete(file)
    End Sub
End Class
