Imports System.IO
Imports Xunit

''' <summary>The project tools, each run through the stand-in host's start on a solution made for it.</summary>
Public Class ProjectJobsTests
    ''' <summary>
    ''' There are three configurations: a PS3 beta, a 360 final and a plain Debug. The header tests
    ''' expect the dump to name 360 Final but never Debug.
    ''' </summary>
    Private Const Configurations As String =
        "<ProjectConfiguration Include=""SN PS3 Beta|Win32"" /><ProjectConfiguration Include=""360 Final|Xbox 360"" /><ProjectConfiguration Include=""Debug|Win32"" />"

    ''' <summary>
    ''' Only 360 Final defines XBOX360, so OnlyFor360 compiles under that configuration and hits its
    ''' #error under any other.
    ''' </summary>
    Private Const Definitions As String =
        "<ItemDefinitionGroup Condition=""'$(Configuration)|$(Platform)'=='360 Final|Xbox 360'""><ClCompile><PreprocessorDefinitions>XBOX360;%(PreprocessorDefinitions)</PreprocessorDefinitions></ClCompile></ItemDefinitionGroup>"
    ''' <summary>A header or file that compiles in 360 Final alone.</summary>
    Private Const OnlyFor360 As String = "#ifndef XBOX360" & vbLf & "#error needs the 360 compiler" & vbLf & "#endif" & vbLf

    ''' <summary>A folder with Game.sln naming game/Game.vcxproj, which holds the given files (path in the project, then text).</summary>
    Private Shared Function MakeSolution(ByVal ParamArray nameThenText As String()) As String
        ' Pairs are read by index, with the name at 2*i and the text at 2*i+1. A name ending in .h
        ' becomes a ClInclude item and any other a ClCompile, with forward slashes turned into
        ' backslashes; for example, "src/mesh.h" gives <ClInclude Include="src\mesh.h" />.
        Dim items = String.Join("", Enumerable.Range(0, nameThenText.Length \ 2).Select(
            Function(i) String.Format("<{0} Include=""{1}"" />", If(nameThenText(2 * i).EndsWith(".h"), "ClInclude", "ClCompile"), nameThenText(2 * i).Replace("/", "\"))))
        ' Even indexes are names and get a "game/" prefix so the files land beside Game.vcxproj,
        ' whose items are relative to it; odd indexes are texts and pass unchanged.
        Dim files = nameThenText.Select(Function(s, i) If(i Mod 2 = 0, "game/" & s, s))
        ' The solution and project are appended as two more name/text pairs; the solution names
        ' one project, Game, at game\Game.vcxproj.
        Return MakeFolder(files.Concat({
            "Game.sln", "Project(""{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"") = ""Game"", ""game\Game.vcxproj"", ""{6A1D9E33-0B7E-4C59-9F43-6C1D1B0A4F10}""" & vbCrLf & "EndProject" & vbCrLf,
            "game/Game.vcxproj", "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""><ItemGroup>" & Configurations & "</ItemGroup><ItemGroup>" & items & "</ItemGroup>" & Definitions & "</Project>"}).ToArray())
    End Function

    <Fact>
    Public Sub CompileUnityFileCompilesTheUnityFileThatIncludesTheActiveFile()
        Dim folder = MakeSolution("src/mesh.cpp", "int mesh() { return 1; }", "build/game_unity.cpp", "#include ""../src/mesh.cpp""" & vbLf & "int broken = ;")
        ' Opening mesh.cpp makes it the active file; the build output below comes from the unity
        ' file that includes it, not from mesh.cpp.
        Dim host = RunMacro("JalbeNix.CompileUnityFile.CompileUnityFile", {}, "--solution", Path.Combine(folder, "Game.sln"), "--open", Path.Combine(folder, "game/src/mesh.cpp"))
        Dim build = host.OutputWindow.OutputWindowPanes.Item("Build").Text
        Assert.Contains("game_unity.cpp:2:", build)
        Assert.EndsWith("Game - 1 error(s), 0 warning(s)" & vbCrLf, build)
        ' After the build, only mesh.cpp is among the open documents, so the unity file is not
        ' left open.
        Assert.Equal({"mesh.cpp"}, host.Documents.List.Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub CompileUnityFileCompilesTheActiveFileWithoutUnityFileAndShowsAFailure()
        Dim folder = MakeSolution("src/mesh.cpp", "int mesh() { return 1; }")
        Dim host = RunMacro("JalbeNix.CompileUnityFile.CompileUnityFile", {}, "--solution", Path.Combine(folder, "Game.sln"), "--open", Path.Combine(folder, "game/src/mesh.cpp"))
        ' With no unity file including it, the active file is compiled itself, with no errors.
        Assert.Equal("Game - 0 error(s), 0 warning(s)" & vbCrLf, host.OutputWindow.OutputWindowPanes.Item("Build").Text)
        ' This run opens no file, so there is no active document, and the macro shows exactly one
        ' box.
        RunMacro("JalbeNix.CompileUnityFile.CompileUnityFile", {}, "--solution", Path.Combine(folder, "Game.sln"))
        Assert.Single(Dialogs)
    End Sub

    <Fact>
    Public Sub HeaderCompilerReportsHeadersThatDoNotCompileAlone()
        ' mesh.h compiles alone, broken.h uses an undeclared type, skipped.h is junk, and main.cpp
        ' is a source file rather than a header.
        Dim folder = MakeSolution("src/mesh.h", "#include <vector>" & vbLf & "struct Mesh { std::vector<int> v; };", "src/broken.h", "struct Broken { Missing m; };",
                                  "src/skipped.h", "junk", "src/main.cpp", "int main() { return 0; }")
        ' The answers are OK to the first box, "1" to pick the project, then the filter. "MESH
        ' broken" still picks mesh.h, so matching ignores case, and skipped.h matches no token.
        Dim host = RunMacro("JalbeNix.HeaderTools.HeaderCompiler", {"OK", "1", "MESH broken"}, "--solution", Path.Combine(folder, "Game.sln"))
        Dim report = host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text
        Dim dump = host.OutputWindow.OutputWindowPanes.Item("Solvitra Dump").Text
        Assert.Contains("User chose project 1 Game", report)
        ' Failed names follow a rule of 126 "=" characters, with lines separated by a bare CR.
        Assert.Contains("Compile Failed (1 Headers)" & vbCr & New String("="c, 126) & vbCr & "broken.h ", report)
        Assert.Matches("Compile Times \(Sorted in milliseconds\)" & vbCr & "=+" & vbCr & "[0-9]+       mesh.h" & vbCr, report)
        ' Two headers pass the filter, and only mesh.h of those compiles.
        Assert.Contains("FINAL REPORT : 1/2 headers compiled.(1 Failed)", report)
        Assert.Contains("broken.h Errors**************", dump)
        ' The dump names the 360 Final configuration but never Debug, so not every configuration
        ' in the project is compiled against.
        Assert.Contains(" 360 Final|Xbox 360 ", dump)
        Assert.DoesNotContain("Debug|Win32", dump)
        Assert.Contains("Missing", dump)
        Assert.Equal(Path.Combine(folder, "Game.sln"), host.Solution.FullName)
        ' game/src still holds only the four files written here, so whatever the tool writes while
        ' compiling a header is gone afterwards.
        Assert.Equal(4, Directory.GetFiles(Path.Combine(folder, "game/src")).Length)
        ' A filter whose only token holds a tab keeps no token, and matches as a whole.
        host = RunMacro("JalbeNix.HeaderTools.HeaderCompiler", {"OK", "1", "mesh" & vbTab & "broken"}, "--solution", Path.Combine(folder, "Game.sln"))
        ' No header name holds "mesh", a tab and "broken", so nothing is processed.
        Assert.Contains("FINAL REPORT : 0/0 headers compiled.(0 Failed)", host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text)
    End Sub

    <Fact>
    Public Sub HeaderCompilerCountsAHeaderOkOnlyWhenEveryConfigurationCompiledIt()
        ' mesh.h compiles anywhere, while xbox.h compiles only under 360 Final.
        Dim folder = MakeSolution("src/mesh.h", "struct Mesh {};", "src/xbox.h", OnlyFor360)
        ' A blank file filter processes every header.
        Dim host = RunMacro("JalbeNix.HeaderTools.HeaderCompiler", {"OK", "1", "   "}, "--solution", Path.Combine(folder, "Game.sln"))
        Dim report = host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text
        ' Both headers are processed. xbox.h is listed as failed and is missing from the
        ' compile-time list, because the PS3 beta configuration rejects it even though 360 Final
        ' compiles it.
        Assert.Contains("2 / 2 header files are to be processed", report)
        Assert.Contains("Compile Failed (1 Headers)" & vbCr & New String("="c, 126) & vbCr & "xbox.h ", report)
        Assert.DoesNotContain("       xbox.h", report)
        Assert.Contains("xbox.h Errors**************", host.OutputWindow.OutputWindowPanes.Item("Solvitra Dump").Text)
        ' With no Beta or Final configuration of the PS3 or 360 nothing compiles, and nothing counts as compiled.
        Dim project = Path.Combine(folder, "game/Game.vcxproj")
        ' Both Replace calls hit every occurrence, so the 360 rename changes the configuration
        ' list and the definition group's condition alike.
        File.WriteAllText(project, File.ReadAllText(project).Replace("SN PS3 Beta", "Release").Replace("360 Final", "Profile"))
        host = RunMacro("JalbeNix.HeaderTools.HeaderCompiler", {"OK", "1", ""}, "--solution", Path.Combine(folder, "Game.sln"))
        ' Both headers are still processed, but neither counts as compiled: 0 of 2, with 2 failed.
        Assert.Contains("FINAL REPORT : 0/2 headers compiled.(2 Failed)", host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text)
    End Sub

    <Fact>
    Public Sub HeaderIncludeZapCommentsOutTheIncludesAHeaderDoesNotNeed()
        ' The header uses std::vector but nothing from <string>.
        Dim folder = MakeSolution("src/mesh.h", "#include <vector>" & vbLf & "#include <string>" & vbLf & "struct Mesh { std::vector<int> v; };" & vbLf)
        Dim host = RunMacro("JalbeNix.HeaderTools.HeaderIncludeZap", {"OK", "", "", "Yes", "Yes", "OK"}, "--solution", Path.Combine(folder, "Game.sln"))
        ' The unneeded include is commented out with the "//?" marker, and every other line is
        ' kept as it was, LF endings included.
        Assert.Equal("#include <vector>" & vbLf & "//?#include <string>" & vbLf & "struct Mesh { std::vector<int> v; };" & vbLf,
                     File.ReadAllText(Path.Combine(folder, "game/src/mesh.h")))
        ' Only mesh.h remains in the folder, so no working copies are left behind.
        Assert.Equal({Path.Combine(folder, "game/src/mesh.h")}, Directory.GetFiles(Path.Combine(folder, "game/src")))
        ' Of the header's two includes, one is zapped.
        Assert.Contains("1/2 includes zapped", host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text)
        ' The per-user log file at this fixed path is removed so that runs do not leave it behind.
        File.Delete("T:\headerZap\" & Environment.UserName & ".log")
    End Sub

    <Fact>
    Public Sub FileCompilerReportsTheCppFilesThatDoNotCompile()
        Dim folder = MakeSolution("src/mesh.h", "struct Mesh {};", "src/mesh.cpp", "#include ""src/mesh.h""" & vbLf & "#include <vector>" & vbLf & "Mesh m;",
                                  "src/broken.cpp", "int broken = ;", "tools/tool.cpp", "int tool;", "src/xbox.cpp", OnlyFor360)
        ' The filter picks three .cpp files. tool.cpp matches no token, and mesh.h matches "mesh"
        ' but is not a .cpp file.
        Dim host = RunMacro("JalbeNix.HeaderTools.FileCompiler", {"OK", "", "mesh broken xbox"}, "--solution", Path.Combine(folder, "Game.sln"))
        Dim report = host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text
        Dim dump = host.OutputWindow.OutputWindowPanes.Item("Solvitra Dump").Text
        Assert.Contains("3 .cpp files are to be processed", report)
        ' The failed names are laid out in padded columns on one line, broken.cpp before xbox.cpp.
        Assert.Contains("Compile Failed (2 Headers)" & vbCr & New String("="c, 126) & vbCr & "broken.cpp                     xbox.cpp ", report)
        ' mesh.cpp is the only timed file, followed by a blank line and the next rule.
        Assert.Matches("Compile Times \(Sorted in milliseconds\)" & vbCr & "=+" & vbCr & "[0-9]+       mesh.cpp" & vbCr & vbCr & "=", report)
        Assert.Contains("FINAL REPORT : 1/3 headers compiled.(2 Failed)", report)
        Assert.Contains("xbox.cpp Errors**************", dump)
        ' The dump counts a file's includes and lists them, here in a different order from the
        ' source.
        Assert.Contains("mesh.cpp (2 includes: vector src/mesh.h )", dump)
        Assert.Contains("broken.cpp:1:", dump)
        ' No documents remain open after the run.
        Assert.Empty(host.Documents.List)
    End Sub

    <Fact>
    Public Sub MissingHeaderGuardsListsHeadersWithoutIfndef()
        Dim folder = MakeSolution("src/guarded.h", "#ifndef G_H" & vbLf & "#define G_H" & vbLf & "#endif", "src/open.h", "int x;")
        Dim host = RunMacro("JalbeNix.HeaderTools.MissingHeaderGuards", {"OK", "", ""}, "--solution", Path.Combine(folder, "Game.sln"))
        Dim report = host.OutputWindow.OutputWindowPanes.Item("Solvitra Report").Text
        ' The report names each header without #ifndef by its full path, and guarded.h is not
        ' named.
        Assert.Contains(Path.Combine(folder, "game/src/open.h") & " has no #ifndef", report)
        Assert.DoesNotContain("guarded.h has no", report)
    End Sub

    <Fact>
    Public Sub ShowFileCodeModelShowsABoxForEachElement()
        ' The file nests a struct with a two-parameter method inside a namespace, next to a
        ' function whose body holds an if.
        Dim folder = MakeSolution("src/mesh.cpp", "namespace gfx {" & vbLf & "struct Mesh {" & vbLf & "  void Draw(int pass, const char* name);" & vbLf & "};" & vbLf &
                                  "int Count() { if (true) { return 1; } return 0; }" & vbLf & "}" & vbLf)
        RunMacro("JalbeNix.HeaderTools.ShowFileCodeModel", {}, "--solution", Path.Combine(folder, "Game.sln"), "--open", Path.Combine(folder, "game/src/mesh.cpp"))
        ' Six boxes are shown for this file.
        Assert.Equal(6, Dialogs.Count)
        ' Without --solution the file is opened outside any project, and the macro shows just one
        ' box.
        RunMacro("JalbeNix.HeaderTools.ShowFileCodeModel", {}, "--open", Path.Combine(folder, "game/src/mesh.cpp"))
        Assert.Single(Dialogs)
    End Sub
End Class
