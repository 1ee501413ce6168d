' Part of the Visual Studio stand-in: the text editor's model. A buffer holds a document's text,
' the points that move with its edits, and its undo steps; the selection, edit points and text
' document of the EnvDTE interfaces work on it.
Namespace VsStandIn

''' <summary>A document's or an Output pane's text.</summary>
Public Class TextBuffer
    Public Text As String = ""
    Public Saved As Boolean = True
    Public ReadOnly Undo As UndoContext
    Friend ReadOnly Points As New List(Of EditPoint)
    Private ReadOnly Steps As New List(Of List(Of String()))
    Private StepContext As Integer

    Public Sub New(ByVal text As String, ByVal undo As UndoContext)
        Me.Text = text
        Me.Undo = undo
    End Sub

    ''' <summary>
    ''' Replaces length characters at start. Points after the replaced text move with it, points
    ''' inside it go to its start. Each edit is one undo step, except while an undo context is
    ''' open, or when joined to the step before.
    ''' </summary>
    Public Sub Edit(ByVal start As Integer, ByVal length As Integer, ByVal newText As String, Optional ByVal joinStep As Boolean = False, Optional ByVal record As Boolean = True)
        Dim oldText = Text.Substring(start, length)
        Text = Text.Remove(start, length).Insert(start, newText)
        For Each p In Points
            If p.Offset >= start + length Then
                p.Offset += newText.Length - length
            ElseIf p.Offset > start Then
                p.Offset = start
            End If
        Next
        Saved = False
        If Not record Then Return
        Dim context = If(Undo IsNot Nothing AndAlso Undo.IsOpen, Undo.Id, 0)
        If Steps.Count = 0 OrElse Not (joinStep OrElse (context <> 0 AndAlso context = StepContext)) Then
            Steps.Add(New List(Of String()))
        End If
        StepContext = context
        Steps(Steps.Count - 1).Add({start.ToString(), oldText, newText})
    End Sub

    ''' <summary>Reverts the last undo step; False when there is none.</summary>
    Public Function UndoStep() As Boolean
        If Steps.Count = 0 Then Return False
        Dim edits = Steps(Steps.Count - 1)
        Steps.RemoveAt(Steps.Count - 1)
        For i = edits.Count - 1 To 0 Step -1
            Edit(CInt(edits(i)(0)), edits(i)(2).Length, edits(i)(1), record:=False)
        Next
        Return True
    End Function

    ''' <summary>The offset where each line starts; a line ends at CR LF, CR or LF.</summary>
    Public Function LineStarts() As List(Of Integer)
        Dim starts As New List(Of Integer) From {0}
        Dim i = 0
        While i < Text.Length
            Dim c = Text(i)
            If c = ControlChars.Cr AndAlso i + 1 < Text.Length AndAlso Text(i + 1) = ControlChars.Lf Then i += 1
            If c = ControlChars.Cr OrElse c = ControlChars.Lf Then starts.Add(i + 1)
            i += 1
        End While
        Return starts
    End Function

    Public Function LineOf(ByVal offset As Integer) As Integer
        Dim starts = LineStarts()
        Dim line = 1
        While line < starts.Count AndAlso starts(line) <= offset
            line += 1
        End While
        Return line
    End Function

    Public Function LineStart(ByVal line As Integer) As Integer
        Dim starts = LineStarts()
        Return starts(Math.Max(1, Math.Min(line, starts.Count)) - 1)
    End Function

    ''' <summary>The offset of the line's break, or the text's end.</summary>
    Public Function LineEnd(ByVal line As Integer) As Integer
        Dim p = LineStart(line)
        While p < Text.Length AndAlso Text(p) <> ControlChars.Cr AndAlso Text(p) <> ControlChars.Lf
            p += 1
        End While
        Return p
    End Function

    ''' <summary>The offset of a 1-based line and column, kept within the line.</summary>
    Public Function OffsetOf(ByVal line As Integer, ByVal column As Integer) As Integer
        Return Math.Min(LineStart(line) + Math.Max(column, 1) - 1, LineEnd(line))
    End Function

    ''' <summary>The line break the text already uses, CR LF for a text without one.</summary>
    Public Function NewLine() As String
        If Text.Contains(vbCrLf) OrElse Not (Text.Contains(vbLf) OrElse Text.Contains(vbCr)) Then Return vbCrLf
        Return If(Text.Contains(vbLf), vbLf, vbCr)
    End Function

    ''' <summary>The offset one character on, a CR LF pair counting as one.</summary>
    Public Function CharRight(ByVal p As Integer) As Integer
        If p >= Text.Length Then Return p
        Return p + If(Text(p) = ControlChars.Cr AndAlso p + 1 < Text.Length AndAlso Text(p + 1) = ControlChars.Lf, 2, 1)
    End Function

    ''' <summary>The offset one character back, a CR LF pair counting as one.</summary>
    Public Function CharLeft(ByVal p As Integer) As Integer
        If p <= 0 Then Return 0
        Return p - If(Text(p - 1) = ControlChars.Lf AndAlso p >= 2 AndAlso Text(p - 2) = ControlChars.Cr, 2, 1)
    End Function

    ''' <summary>Moves over the characters of one word: a run of letters, digits and "_", or of other signs, and the blanks after it.</summary>
    Public Function WordRight(ByVal p As Integer) As Integer
        If p >= Text.Length Then Return p
        If IsBreak(p) Then Return CharRight(p)
        Dim kind = CharKind(Text(p))
        While p < Text.Length AndAlso Not IsBreak(p) AndAlso CharKind(Text(p)) = kind
            p += 1
        End While
        While p < Text.Length AndAlso CharKind(Text(p)) = 0 AndAlso Not IsBreak(p)
            p += 1
        End While
        Return p
    End Function

    ''' <summary>Moves back over blanks and then one word, to the word's start.</summary>
    Public Function WordLeft(ByVal p As Integer) As Integer
        If p <= 0 Then Return 0
        If IsBreak(p - 1) Then Return CharLeft(p)
        While p > 0 AndAlso CharKind(Text(p - 1)) = 0 AndAlso Not IsBreak(p - 1)
            p -= 1
        End While
        If p = 0 OrElse IsBreak(p - 1) Then Return p
        Dim kind = CharKind(Text(p - 1))
        While p > 0 AndAlso Not IsBreak(p - 1) AndAlso CharKind(Text(p - 1)) = kind
            p -= 1
        End While
        Return p
    End Function

    Private Function IsBreak(ByVal p As Integer) As Boolean
        Return Text(p) = ControlChars.Cr OrElse Text(p) = ControlChars.Lf
    End Function

    Private Shared Function CharKind(ByVal c As Char) As Integer
        If Char.IsWhiteSpace(c) Then Return 0
        Return If(Char.IsLetterOrDigit(c) OrElse c = "_"c, 1, 2)
    End Function
End Class

''' <summary>
''' A point in a buffer that moves with its edits: the stand-in for EditPoint, and for the
''' TextPoint and VirtualPoint a selection's ends give.
''' </summary>
<StandInFor(GetType(EnvDTE.EditPoint), GetType(EnvDTE.VirtualPoint))>
Public Class EditPoint
    Public ReadOnly Buffer As TextBuffer
    Public Offset As Integer

    Public Sub New(ByVal buffer As TextBuffer, ByVal offset As Integer)
        Me.Buffer = buffer
        Me.Offset = offset
        buffer.Points.Add(Me)
    End Sub

    Public ReadOnly Property Line As Integer
        Get
            Return Buffer.LineOf(Offset)
        End Get
    End Property

    Public ReadOnly Property LineCharOffset As Integer
        Get
            Return Offset - Buffer.LineStart(Line) + 1
        End Get
    End Property

    Public ReadOnly Property AtStartOfLine As Boolean
        Get
            Return LineCharOffset = 1
        End Get
    End Property

    Public Function CreateEditPoint() As EditPoint
        Return New EditPoint(Buffer, Offset)
    End Function

    Public Sub StartOfLine()
        Offset = Buffer.LineStart(Line)
    End Sub

    Public Sub EndOfLine()
        Offset = Buffer.LineEnd(Line)
    End Sub

    Public Sub StartOfDocument()
        Offset = 0
    End Sub

    Public Sub EndOfDocument()
        Offset = Buffer.Text.Length
    End Sub

    Public Sub LineDown(ByVal count As Integer)
        Offset = Buffer.OffsetOf(Line + count, LineCharOffset)
    End Sub

    Public Sub MoveToLineAndOffset(ByVal line As Integer, ByVal offset As Integer)
        Me.Offset = Buffer.OffsetOf(line, offset)
    End Sub

    ''' <summary>The text from the start of line first to the end of the line before exclusiveEnd, without its break.</summary>
    Public Function GetLines(ByVal first As Integer, ByVal exclusiveEnd As Integer) As String
        Dim start = Buffer.LineStart(first)
        Return Buffer.Text.Substring(start, Buffer.LineEnd(exclusiveEnd - 1) - start)
    End Function

    Public Sub Insert(ByVal text As String)
        Buffer.Edit(Offset, 0, text)
    End Sub

    ''' <summary>Deletes up to another point, or a count of characters (backwards when negative).</summary>
    Public Sub Delete(ByVal pointOrCount As Object)
        Dim other = If(TypeOf pointOrCount Is EditPoint, CType(pointOrCount, EditPoint).Offset,
                       Math.Max(0, Math.Min(Buffer.Text.Length, Offset + CInt(pointOrCount))))
        Buffer.Edit(Math.Min(Offset, other), Math.Abs(other - Offset), "")
    End Sub
End Class

''' <summary>The stand-in for a text document: its buffer, one selection and its document.</summary>
<StandInFor(GetType(EnvDTE.TextDocument))>
Public Class TextDocument
    Public ReadOnly Buffer As TextBuffer
    Public ReadOnly Property Selection As TextSelection
    Public ReadOnly Property Parent As Document

    Public Sub New(ByVal buffer As TextBuffer, ByVal parent As Document)
        Me.Buffer = buffer
        Me.Parent = parent
        Selection = New TextSelection(buffer)
    End Sub

    Public Function CreateEditPoint(ByVal point As Object) As EditPoint
        Return New EditPoint(Buffer, If(point Is Nothing, 0, CType(point, EditPoint).Offset))
    End Function
End Class

<StandInFor(GetType(EnvDTE.TextRanges))>
Public Class TextRanges
    Public ReadOnly Range As TextRange

    Public Sub New(ByVal range As TextRange)
        Me.Range = range
    End Sub

    Public Function Item(ByVal index As Integer) As TextRange
        If index <> 1 Then Throw New ArgumentException("a stream selection has one range")
        Return Range
    End Function
End Class

<StandInFor(GetType(EnvDTE.TextRange))>
Public Class TextRange
    Public ReadOnly Property StartPoint As EditPoint

    Public Sub New(ByVal startPoint As EditPoint)
        Me.StartPoint = startPoint
    End Sub
End Class

''' <summary>
''' The stand-in for a text selection: the text from the anchor to the active point, both moving
''' with the buffer's edits. A move without extend takes the anchor along.
''' </summary>
<StandInFor(GetType(EnvDTE.TextSelection))>
Public Class TextSelection
    Public ReadOnly Buffer As TextBuffer
    Public ReadOnly Anchor As EditPoint
    Public ReadOnly Active As EditPoint
    ''' <summary>The host's clipboard, shared by every selection.</summary>
    Public Shared Clipboard As String = ""

    Public Sub New(ByVal buffer As TextBuffer)
        Me.Buffer = buffer
        Anchor = New EditPoint(buffer, 0)
        Active = New EditPoint(buffer, 0)
    End Sub

    Public Sub MoveTo(ByVal offset As Integer, Optional ByVal extend As Boolean = False)
        Active.Offset = Math.Max(0, Math.Min(offset, Buffer.Text.Length))
        If Not extend Then Anchor.Offset = Active.Offset
    End Sub

    Public Sub SelectRange(ByVal anchorOffset As Integer, ByVal activeOffset As Integer)
        MoveTo(anchorOffset)
        MoveTo(activeOffset, True)
    End Sub

    Private ReadOnly Property First As Integer
        Get
            Return Math.Min(Anchor.Offset, Active.Offset)
        End Get
    End Property

    Private ReadOnly Property Last As Integer
        Get
            Return Math.Max(Anchor.Offset, Active.Offset)
        End Get
    End Property

    ''' <summary>Typing replaces the selected text and leaves the caret after it.</summary>
    Public Property Text As String
        Get
            Return Buffer.Text.Substring(First, Last - First)
        End Get
        Set(ByVal value As String)
            Dim start = First
            Buffer.Edit(start, Last - start, value)
            MoveTo(start + value.Length)
        End Set
    End Property

    Public ReadOnly Property ActivePoint As EditPoint
        Get
            Return Active.CreateEditPoint()
        End Get
    End Property

    Public ReadOnly Property AnchorPoint As EditPoint
        Get
            Return Anchor.CreateEditPoint()
        End Get
    End Property

    Public ReadOnly Property TextRanges As TextRanges
        Get
            Return New TextRanges(New TextRange(New EditPoint(Buffer, First)))
        End Get
    End Property

    Public Sub StartOfDocument(ByVal extend As Boolean)
        MoveTo(0, extend)
    End Sub

    Public Sub EndOfDocument(ByVal extend As Boolean)
        MoveTo(Buffer.Text.Length, extend)
    End Sub

    Public Sub StartOfLine(ByVal where As EnvDTE.vsStartOfLineOptions, ByVal extend As Boolean)
        MoveTo(Buffer.LineStart(Active.Line), extend)
    End Sub

    Public Sub EndOfLine(ByVal extend As Boolean)
        MoveTo(Buffer.LineEnd(Active.Line), extend)
    End Sub

    Public Sub LineUp(ByVal extend As Boolean, ByVal count As Integer)
        MoveTo(Buffer.OffsetOf(Active.Line - count, Active.LineCharOffset), extend)
    End Sub

    Public Sub LineDown(ByVal extend As Boolean, ByVal count As Integer)
        MoveTo(Buffer.OffsetOf(Active.Line + count, Active.LineCharOffset), extend)
    End Sub

    ''' <summary>Moves the active point count steps, each as the step function gives.</summary>
    Private Sub Move(ByVal stepOnce As Func(Of Integer, Integer), ByVal extend As Boolean, ByVal count As Integer)
        Dim p = Active.Offset
        For i = 1 To count
            p = stepOnce(p)
        Next
        MoveTo(p, extend)
    End Sub

    Public Sub CharRight(ByVal extend As Boolean, ByVal count As Integer)
        Move(AddressOf Buffer.CharRight, extend, count)
    End Sub

    Public Sub CharLeft(ByVal extend As Boolean, ByVal count As Integer)
        Move(AddressOf Buffer.CharLeft, extend, count)
    End Sub

    Public Sub WordLeft(ByVal extend As Boolean, ByVal count As Integer)
        Move(AddressOf Buffer.WordLeft, extend, count)
    End Sub

    Public Sub WordRight(ByVal extend As Boolean, ByVal count As Integer)
        Move(AddressOf Buffer.WordRight, extend, count)
    End Sub

    Public Sub Collapse()
        Anchor.Offset = Active.Offset
    End Sub

    Public Sub NewLine(ByVal count As Integer)
        For i = 1 To count
            Text = Buffer.NewLine()
        Next
    End Sub

    Public Sub SelectAll()
        SelectRange(0, Buffer.Text.Length)
    End Sub

    ''' <summary>Selects the next match after the active point; False when there is none.</summary>
    Public Function FindText(ByVal pattern As String, ByVal flags As Integer) As Boolean
        Dim comparison = If((flags And EnvDTE.vsFindOptions.vsFindOptionsMatchCase) <> 0, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim hit = Buffer.Text.IndexOf(pattern, Active.Offset, comparison)
        If hit < 0 Then Return False
        SelectRange(hit, hit + pattern.Length)
        Return True
    End Function

    Public Sub MoveToPoint(ByVal point As EditPoint, ByVal extend As Boolean)
        MoveTo(point.Offset, extend)
    End Sub

    Public Sub Copy()
        Clipboard = Text
    End Sub

    Public Sub Paste()
        Text = Clipboard
    End Sub
End Class

End Namespace
