Imports EnvDTE

Namespace JalbeNix
''' <summary>
''' Every public Sub here edits the active document of the environment object held in
''' _ApplicationObjects.DTE inside one undo context, opening it before the first edit and closing it
''' in a Finally block so the context is closed even when an insert throws. The Functions take their
''' text or document as arguments and open no undo context.
''' </summary>
Public Module Comments

    ''' <summary>
    ''' Returns the last space-separated token before the first "(", e.g. "void Foo::Bar(int a)"
    ''' gives "Foo::Bar". A line without "(" gives "".
    ''' </summary>
    Public Function GetFunctionName(ByVal Line As String) As String
        Dim tempStr As String
        Dim Pos As Integer

        ' IndexOf finds the first "(", so for "Foo(Bar(x))" only the text before it, "Foo", is
        ' examined.
        Pos = Line.IndexOf("(")
        If (Pos <> -1) Then
            tempStr = Line.Substring(0, Pos)
            ' Only a space splits tokens: "void Foo (int a)" leaves "void Foo ", whose last space
            ' is at the end, so the result is "" and no header is written; a tab between type and
            ' name stays in the result.
            Pos = tempStr.LastIndexOf(" ")
            If (Pos <> -1) Then
                tempStr = tempStr.Substring(Pos + 1, tempStr.Length - (Pos + 1))
            End If

            ' With no space before "(", the whole prefix is kept and Trim strips its indentation,
            ' so a tab-indented "Foo(int)" gives "Foo".
            GetFunctionName = tempStr.Trim()
        Else
            GetFunctionName = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the token after "class", e.g. "class Foo : public Bar" gives "Foo". The line needs a
    ''' second token; a lone "class" throws.
    ''' </summary>
    Public Function GetClassName(ByVal Line As String) As String
        Dim tempStr As String

        tempStr = Line.Trim()
        If (tempStr.StartsWith("class")) Then
            ' Split cuts on each single space, so two spaces after "class" put "" at index 1;
            ' GetValue returns Object, which the assignment converts to String. Any line beginning
            ' with the letters "class", such as "classic x", also takes this branch and gives "x".
            GetClassName = tempStr.Split(" "c).GetValue(1)
        Else
            GetClassName = ""
        End If
    End Function

    ' Grabs the function name off the given line
    Public Function GetFunctionName(ByVal TDoc As TextDocument, ByVal LineNum As Integer) As String
        Dim EDoc As EditPoint
        Dim tempStr As String

        EDoc = TDoc.CreateEditPoint()
        ' The end line is exclusive, so exactly line LineNum (1-based) is read.
        tempStr = EDoc.GetLines(LineNum, LineNum + 1)
        ' Passing a String picks the overload above, which does the parsing.
        GetFunctionName = GetFunctionName(tempStr)
    End Function


    ' Puts in function header for the function on the given line
    Public Function CommentFunctionAtLine(ByVal TDoc As TextDocument, ByVal LineNum As Integer) As Boolean
        Dim Fname As String
        Dim EDoc As EditPoint

        ' Nothing is inserted when the line has no "("; the caller uses the False result to leave
        ' the caret alone.
        Fname = GetFunctionName(TDoc, LineNum)
        ' An empty name covers both a line with no "(" and one whose last space sits right before
        ' it.
        If (Fname.Length > 0) Then
            ' A new edit point starts at the first line, so moving down LineNum - 1 lines lands on
            ' line LineNum.
            EDoc = TDoc.CreateEditPoint()
            EDoc.LineDown(LineNum - 1)
            ' Starting at column one puts the header before the line's indentation, which stays
            ' with the function line.
            EDoc.StartOfLine()

            ' The three header lines go above the function line and push it down by three.
            EDoc.Insert("//")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// name:")
            ' Each Insert leaves the edit point after its text, so these calls write the header in
            ' order; the function name follows two tabs.
            EDoc.Insert(vbTab & vbTab)
            EDoc.Insert(Fname)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// description:")
            EDoc.Insert(vbTab & vbCrLf)

            CommentFunctionAtLine = True
        Else
            CommentFunctionAtLine = False
        End If
    End Function

    Public Sub CommentFunction()
        Dim TDoc As TextDocument
        Dim LineNum As Integer
        Dim Sel As TextSelection

        ' All inserts are grouped so a single undo removes the whole header.
        _ApplicationObjects.DTE.UndoContext.Open("Function comment header", False)
        Try
            TDoc = CType(_ApplicationObjects.DTE.ActiveDocument.Object("TextDocument"), TextDocument)
            Sel = TDoc.Selection

            ' ActivePoint.Line is 1-based, the same numbering that GetLines and LineDown use here.
            LineNum = Sel.ActivePoint.Line
            If CommentFunctionAtLine(TDoc, LineNum) Then
                ' The caret moved down with the function line, so one line up is the description line;
                ' ending there puts the caret after its tab.
                TDoc.Selection.LineUp(True, 1)
                TDoc.Selection.Collapse()
                TDoc.Selection.EndOfLine(False)
            End If
        Finally
            _ApplicationObjects.DTE.UndoContext.Close()
        End Try
    End Sub


    Public Sub CommentSourceFile()
        Dim TDoc As TextDocument
        Dim EDoc As EditPoint
        Dim Filename As String

        _ApplicationObjects.DTE.UndoContext.Open("Source file comment header", False)
        Try
            TDoc = CType(_ApplicationObjects.DTE.ActiveDocument.Object("TextDocument"), TextDocument)
            EDoc = TDoc.CreateEditPoint()

            ' Parent is the Document; its Name is the file name without a folder, written into the
            ' filename entry.
            Filename = TDoc.Parent.Name

            ' The block goes before the file's existing text, which ends up after the "Code"
            ' banner and one blank line.
            EDoc.StartOfDocument()
            EDoc.Insert("//")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// filename:")
            EDoc.Insert(vbTab)
            EDoc.Insert(Filename)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// description:")
            EDoc.Insert(vbTab & vbCrLf)
            EDoc.Insert("//")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Include Files ------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// C headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// Rage headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// Game headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Defines ------------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Constants ----------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Structure/Class Definitions ----------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Globals ------------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Static Globals -----------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Static class members -----------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Code ---------------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)

            TDoc.Selection.StartOfDocument(False)
            TDoc.Selection.LineDown(True, 1)
            TDoc.Selection.Collapse()
            TDoc.Selection.EndOfLine(False)
        Finally
            _ApplicationObjects.DTE.UndoContext.Close()
        End Try
    End Sub


    Public Sub CommentHeaderFile()
        Dim TDoc As TextDocument
        Dim EDoc As EditPoint
        Dim Filename As String
        Dim HeaderDefine As String

        _ApplicationObjects.DTE.UndoContext.Open("Source file comment header", False)
        Try
            TDoc = CType(_ApplicationObjects.DTE.ActiveDocument.Object("TextDocument"), TextDocument)
            EDoc = TDoc.CreateEditPoint()

            Filename = TDoc.Parent.Name
            ' A name like "Foo.h" becomes "INC_FOO_H_".
            HeaderDefine = "INC_" & Filename.ToUpper() & "_"
            ' Every dot becomes an underscore, e.g. "a.b.h" gives "INC_A_B_H_"; other characters
            ' pass through unchanged.
            HeaderDefine = HeaderDefine.Replace(".", "_")

            EDoc.StartOfDocument()
            EDoc.Insert("//")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// filename:")
            EDoc.Insert(vbTab)
            EDoc.Insert(Filename)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// description:")
            EDoc.Insert(vbTab & vbCrLf)
            EDoc.Insert("//")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            ' The opening guard pair sits after the comment block and before the section banners.
            EDoc.Insert("#ifndef " & HeaderDefine)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("#define " & HeaderDefine)
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Include Files ------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// C headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// Rage headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// Game headers")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Defines ------------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Constants ----------------------------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Structure/Class Definitions ----------------------------------------------")
            EDoc.Insert(vbCrLf)
            EDoc.Insert(vbCrLf)
            EDoc.Insert("// --- Globals ------------------------------------------------------------------")
            ' Unlike the source-file block, this one stops after the Globals banner and a single
            ' line break, with no blank line before the existing text.
            EDoc.Insert(vbCrLf)
            ' The file's existing text stays between the Globals section and the closing guard.
            EDoc.EndOfDocument()
            EDoc.Insert(vbCrLf)
            ' The closing line names the same macro as the opening pair, after one blank line
            ' following the original text.
            EDoc.Insert("#endif // !" & HeaderDefine)
            EDoc.Insert(vbCrLf)

            TDoc.Selection.StartOfDocument(False)
            TDoc.Selection.LineDown(True, 1)
            TDoc.Selection.Collapse()
            TDoc.Selection.EndOfLine(False)
        Finally
            _ApplicationObjects.DTE.UndoContext.Close()
        End Try
    End Sub

End Module
End Namespace
