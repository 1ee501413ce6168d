Imports System.IO
Imports Xunit

''' <summary>The editor macros, each run through the stand-in host's start on a file made for it.</summary>
Public Class EditorJobsTests
    <Fact>
    Public Sub AlphabeticalSortSortsTheSelectedLinesAsOneUndoStep()
        ' Line starts are 0, 6, 13, 20 and 25, so --select 4,1,1,3 puts the anchor at offset 20
        ' and the active point at offset 2.
        Dim folder = MakeFolder("list.txt", "zeta" & vbCrLf & "alpha" & vbCrLf & "gamma" & vbCrLf & "end" & vbCrLf)
        Dim file = Path.Combine(folder, "list.txt")
        ' Selected upwards, from the start of line 4 to the middle of line 1.
        Dim host = RunMacro("JalbeNix.Misc.AlphabeticalSort", {}, "--open", file, "--select", "4,1,1,3")
        Assert.Equal("alpha" & vbCrLf & "gamma" & vbCrLf & "zeta" & vbCrLf & "end" & vbCrLf, IO.File.ReadAllText(file))
        ' One Undo call restores the whole original text, so every edit the sort made went into a
        ' single undo step.
        Assert.True(host.ActiveDocument.Undo())
        ' The buffer is read here, not the file, because the host saved the sorted text before
        ' Undo ran.
        Assert.Equal("zeta" & vbCrLf & "alpha" & vbCrLf & "gamma" & vbCrLf & "end" & vbCrLf, host.ActiveDocument.TextDocument.Buffer.Text)
        ' Without a document the macro fails, and its undo context is closed all the same.
        Assert.False(RunMacro("JalbeNix.Misc.AlphabeticalSort", {}).UndoContext.IsOpen)
    End Sub

    <Fact>
    Public Sub AlphabeticalSortCountsAPartlySelectedLastLineAndLeavesOneLine()
        Dim file = Path.Combine(MakeFolder("list.txt", "b" & vbCrLf & "c" & vbCrLf & "a" & vbCrLf), "list.txt")
        RunMacro("JalbeNix.Misc.AlphabeticalSort", {}, "--open", file, "--select", "1,1,3,2")
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf, IO.File.ReadAllText(file))
        RunMacro("JalbeNix.Misc.AlphabeticalSort", {}, "--open", file, "--select", "2,1,2,2")
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub CommentFunctionPutsTheHeaderAboveTheCaretLine()
        Dim file = Path.Combine(MakeFolder("w.cpp", "int a;" & vbCrLf & "void Widget::Draw(int x)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf), "w.cpp")
        Dim host = RunMacro("JalbeNix.Comments.CommentFunction", {}, "--open", file, "--caret", "2,8")
        Assert.Equal("int a;" & vbCrLf & "//" & vbCrLf & "// name:" & vbTab & vbTab & "Widget::Draw" & vbCrLf & "// description:" & vbTab & vbCrLf &
                     "void Widget::Draw(int x)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf, IO.File.ReadAllText(file))
        Dim caret = host.ActiveDocument.Selection.ActivePoint
        ' Column 17 is the end of the description line: 15 characters of "// description:" plus
        ' the tab.
        Assert.Equal({4, 17}, {caret.Line, caret.LineCharOffset})
    End Sub

    <Fact>
    Public Sub CommentFunctionLeavesALineWithoutParenthesis()
        Dim file = Path.Combine(MakeFolder("w.cpp", "int a;" & vbCrLf), "w.cpp")
        ' The caret line has no parenthesis, so the macro inserts no header.
        RunMacro("JalbeNix.Comments.CommentFunction", {}, "--open", file, "--caret", "1,2")
        Assert.Equal("int a;" & vbCrLf, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub CommentSourceFileWritesTheTemplateAtTheTop()
        ' The text has no final line break, and it still ends the file after the template.
        Dim file = Path.Combine(MakeFolder("Mesh.cpp", "int x;"), "Mesh.cpp")
        RunMacro("JalbeNix.Comments.CommentSourceFile", {}, "--open", file)
        Dim text = IO.File.ReadAllText(file)
        ' The file name in the template is the document's own name.
        Assert.StartsWith("//" & vbCrLf & "// filename:" & vbTab & "Mesh.cpp" & vbCrLf & "// description:" & vbTab & vbCrLf, text)
        Assert.EndsWith("// --- Code ---------------------------------------------------------------------" & vbCrLf & vbCrLf & "int x;", text)
    End Sub

    <Fact>
    Public Sub CommentHeaderFilePutsTheIncludeGuardAroundTheText()
        Dim file = Path.Combine(MakeFolder("Mesh.h", "int y;"), "Mesh.h")
        ' The guard name comes from the file name, upper-cased with the dot as "_".
        RunMacro("JalbeNix.Comments.CommentHeaderFile", {}, "--open", file)
        Dim text = IO.File.ReadAllText(file)
        Assert.Contains(vbCrLf & "#ifndef INC_MESH_H_" & vbCrLf & "#define INC_MESH_H_" & vbCrLf, text)
        ' A line break is added after the last line, before #endif.
        Assert.EndsWith("// --- Globals ------------------------------------------------------------------" & vbCrLf & "int y;" & vbCrLf & "#endif // !INC_MESH_H_" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub UnusedParamAndAssertOnlyWrapTheWordBeforeTheCaret()
        Dim file = Path.Combine(MakeFolder("f.cpp", "void f(int count)"), "f.cpp")
        RunMacro("JalbeNix.CodeHelpers.UnusedParam", {}, "--open", file, "--caret", "1,17")
        Assert.Equal("void f(int UNUSED_PARAM(count))", IO.File.ReadAllText(file))
        ' The first run rewrote the file, so it gets its first text back for the second macro.
        IO.File.WriteAllText(file, "void f(int count)")
        RunMacro("JalbeNix.CodeHelpers.AssertOnly", {}, "--open", file, "--caret", "1,17")
        Assert.Equal("void f(int ASSERT_ONLY(count))", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub FileHeaderAsksAndKeepsTheUserNameAsOneUndoStep()
        Dim folder = MakeFolder("Widget.cs", "class Widget {}")
        Dim file = Path.Combine(folder, "Widget.cs")
        Dim globals = Path.Combine(folder, "globals.txt")
        ' The globals file sits in the test's folder, so the kept name does not come from the
        ' default file under ApplicationData; {"Jane"} is the answer the prompt gets, as the
        ' Author line shows.
        Dim host = RunMacro("DotNet.CSharp.FileHeader", {"Jane"}, "--open", file, "--globals", globals)
        ' On the first run, nothing is kept yet, so the prompt offers its default name.
        Assert.Equal({"Enter username: Default User"}, Dialogs)
        Assert.Equal("//" & vbCrLf & "// File: Widget.cs" & vbCrLf & "// Author: Jane" & vbCrLf & "// Description: Implementation of Widget.cs class" & vbCrLf &
                     "//" & vbCrLf & vbCrLf & "class Widget {}" & vbCrLf & vbCrLf & "// Widget.cs" & vbCrLf, IO.File.ReadAllText(file))
        ' A single Undo removes both the header and the footer.
        Assert.True(host.ActiveDocument.Undo())
        Assert.Equal("class Widget {}", host.ActiveDocument.TextDocument.Buffer.Text)
        RunMacro("DotNet.CSharp.FileHeader", {"Jane"}, "--open", file, "--globals", globals)
        ' The second run's prompt offers the name the first run kept in the globals file.
        Assert.Equal({"Enter username: Jane"}, Dialogs)
    End Sub

    <Fact>
    Public Sub ClassTemplatePutsTheRegionsBelowTheClassBrace()
        ' The file uses LF breaks, and the caret sits on the comment line above the class.
        Dim file = Path.Combine(MakeFolder("W.cs", "// class notes" & vbLf & "class Widget" & vbLf & "{" & vbLf & "    int count;" & vbLf & "}" & vbLf), "W.cs")
        RunMacro("DotNet.CSharp.ClassTemplate", {}, "--open", file, "--caret", "1,4")
        Dim lines = IO.File.ReadAllLines(file)
        ' The regions start right after the class's opening brace, not at the caret line.
        Assert.Equal({"class Widget", "{", " ", "#region Constants", "#endregion // Constants", ""}, lines.Skip(1).Take(6))
        Assert.Equal(7, lines.Count(Function(l) l.StartsWith("#region ")))
        ' The class's existing member stays after the last region, before the closing brace.
        Assert.Equal({"#endregion // Private Methods", "", "   int count;", "}"}, lines.Skip(lines.Length - 4))
    End Sub

    <Fact>
    Public Sub NewPublicPropertyInsertsThePropertyAndItsField()
        Dim file = Path.Combine(MakeFolder("W.cs", ""), "W.cs")
        ' The three answers give the property's name, its type and its field.
        RunMacro("DotNet.CSharp.NewPublicProperty", {"Count", "int", "m_count"}, "--open", file)
        ' In an empty file, the inserted text starts with a line break, and the field follows the
        ' property.
        Assert.Equal({"", "public int Count", "{", "get { return (m_count); }", "set { m_count = value; }", "}", "private int m_count;"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub NewExceptionClassInsertsTheClassWithFourConstructors()
        Dim file = Path.Combine(MakeFolder("E.cs", ""), "E.cs")
        RunMacro("DotNet.CSharp.NewExceptionClass", {"LoadFailed"}, "--open", file)
        ' The prompt offers its default class name, and the answer LoadFailed is used in its
        ' place.
        Assert.Equal({"Enter exception class name: exExceptionClass"}, Dialogs)
        Dim text = IO.File.ReadAllText(file)
        Assert.StartsWith(vbCrLf & "public class LoadFailed : Exception" & vbCrLf, text)
        ' Each constructor line starts with the class name the prompt returned.
        Assert.Equal(4, IO.File.ReadAllLines(file).Count(Function(l) l.StartsWith("public LoadFailed(")))
        Assert.Contains("public LoadFailed(String sMessage, Exception InnerException)" & vbCrLf & " : base(sMessage, InnerException)", text)
        Assert.EndsWith("#endregion" & vbCrLf & "}" & vbCrLf, text)
    End Sub
End Class
