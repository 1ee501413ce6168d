' Wrap the word at the caret in a macro call by adding ")" one character right, then the macro
' name and "(" two words back.
Namespace JalbeNix
Public Module CodeHelpers
    Public Sub UnusedParam()
        _ApplicationObjects.DTE.ActiveDocument.Selection.CharRight()
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = ")"
        ' False keeps the selection empty, so the next assignment inserts.
        _ApplicationObjects.DTE.ActiveDocument.Selection.WordLeft(False, 2)
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = "UNUSED_PARAM("
    End Sub

    Public Sub AssertOnly()
        _ApplicationObjects.DTE.ActiveDocument.Selection.CharRight()
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = ")"
        _ApplicationObjects.DTE.ActiveDocument.Selection.WordLeft(False, 2)
        _ApplicationObjects.DTE.ActiveDocument.Selection.Text = "ASSERT_ONLY("
    End Sub
End Module
End Namespace
