Imports EnvDTE80

Namespace DotNet
 ''' <summary>
 ''' Editor macros that type C# text at the active document's selection; each macro wraps its edits
 ''' in one undo context so a single Undo removes the whole insertion.
 ''' </summary>
 Public Module CSharp

  ''' <summary>
  ''' Writes a comment header at the top of the active document and a file-name trailer at the
  ''' bottom, both in the same undo step.
  ''' </summary>
  Public Sub FileHeader()
    Dim strUser As String

    ' Begin an undo context
    DTE.UndoContext.Open("C# File Header")
    Try
      ' need to get the username from the dte environment
      ' if it does not exist use default
      strUser = "Default User"
      ' With no stored value the prompt falls back to "Default User".
      If DTE.Globals.VariableExists("username") Then
        strUser = DTE.Globals.VariableValue("username")
      End If

      ' need to confirm the dte change user name
      strUser = InputBox("Username:", "Enter username", strUser)
      ' The prompt's result, even if edited or empty, replaces the stored name.
      DTE.Globals.VariableValue("username") = strUser
      ' Persisting the global keeps the name across sessions, so the next run offers it as the
      ' default.
      DTE.Globals.VariablePersists("username") = True

      ' Set ourselves to the start of the file
      DTE.ActiveDocument.Selection.StartOfDocument()

      ' Build the file header
      ' Output the file header
      DTE.ActiveDocument.Selection.Text = "//"
      DTE.ActiveDocument.Selection.NewLine()
      ' For a document named "Widget.cs" this gives "// File: Widget.cs" and, two lines down, "//
      ' Description: Implementation of Widget.cs class".
      DTE.ActiveDocument.Selection.Text = "// File: " & DTE.ActiveDocument.Name
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "// Author: " & strUser
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "// Description: Implementation of " & DTE.ActiveDocument.Name & " class"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "//"
      DTE.ActiveDocument.Selection.NewLine()

      ' just in case we need to add more spacing
      DTE.ActiveDocument.Selection.NewLine()

      ' move to the end of the file and add file name
      DTE.ActiveDocument.Selection.EndOfDocument()
      ' Two line breaks keep the trailer apart from whatever code ends the file.
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "// " & DTE.ActiveDocument.Name
      DTE.ActiveDocument.Selection.NewLine()
    Finally
      ' We are done, close the undo context
      DTE.UndoContext.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Inserts empty regions, in a fixed order, just below the opening brace of the first class found
  ''' after the selection.
  ''' </summary>
  Public Sub ClassTemplate()

    ' Begin an undo context
    DTE.UndoContext.Open("C# Class Template")
    Try
      ' Move the cursor to the start of the class declaration
      ' The brace search starts from the matched "class" keyword, so it finds that class's opening
      ' brace rather than an earlier one. Without both, nothing is inserted.
      If Not (DTE.ActiveDocument.Selection.FindText("class") AndAlso DTE.ActiveDocument.Selection.FindText("{")) Then
        Exit Sub
      End If
      ' Moving down a line before breaking puts the regions after the brace line rather than
      ' splitting it.
      DTE.ActiveDocument.Selection.LineDown()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the constant region
      DTE.ActiveDocument.Selection.Text = "#region Constants"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Constants"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the events region
      DTE.ActiveDocument.Selection.Text = "#region Events"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Events"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the properties and data region
      DTE.ActiveDocument.Selection.Text = "#region Properties and Associated Member Data"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Properties and Associated Member Data"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the members region includes any non-property related member data
      DTE.ActiveDocument.Selection.Text = "#region Member Data"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Member Data"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the constructors region
      DTE.ActiveDocument.Selection.Text = "#region Constructor(s)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Constructor(s)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the methods used to control the application
      DTE.ActiveDocument.Selection.Text = "#region Controller Methods"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Controller Methods"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()

      ' output the private methods
      DTE.ActiveDocument.Selection.Text = "#region Private Methods"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion // Private Methods"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
    Finally
      ' we are done close the undo context
      DTE.UndoContext.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Prompts for name, type and backing field, then inserts the property followed by its field at
  ''' the selection.
  ''' </summary>
  Public Sub NewPublicProperty()

    ' Begin an undo context
    DTE.UndoContext.Open("C# New Public Property")
    Try
      Dim sPropertyName As String
      Dim sPropertyType As String
      Dim sVariableName As String

      ' get the new property name
      sPropertyName = InputBox("Property Name:", "Enter property name")

      ' get the new property type
      sPropertyType = InputBox("Property Type:", "Enter property type")

      ' get the variable name
      sVariableName = InputBox("Variable Name:", "Enter variable name")

      ' A cancelled prompt answers empty, and the macro then inserts nothing.
      If sPropertyName = "" Or sPropertyType = "" Or sVariableName = "" Then
        Exit Sub
      End If

      ' output the property with get and set
      DTE.ActiveDocument.Selection.NewLine()
      ' For name "Count", type "int" and field "m_count" this yields "public int Count", a get/set
      ' pair using m_count, and "private int m_count;".
      DTE.ActiveDocument.Selection.Text = "public " & sPropertyType & " " & sPropertyName
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "get { return (" & sVariableName & "); }"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "set { " & sVariableName & " = value; }"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "private " & sPropertyType & " " & sVariableName & ";"
    Finally
      ' close then end the undo context
      DTE.UndoContext.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Inserts an Exception subclass with the four constructors that mirror those of Exception, each
  ''' passing its arguments to base.
  ''' </summary>
  Public Sub NewExceptionClass()

    ' Begin an undo context
    DTE.UndoContext.Open("C# New Exception Class")
    Try
      Dim sClassName As String

      ' Get the exception class name
      sClassName = InputBox("Exception Class:", "Enter exception class name", "exExceptionClass")
      If sClassName = "" Then
        Exit Sub
      End If

      ' Output the exception class
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "public class " & sClassName & " : Exception"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#region Constructors"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "public " & sClassName & "()"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = " : base( )"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "public " & sClassName & "(String sMessage)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = " : base(sMessage)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "public " & sClassName & "(String sMessage, Exception InnerException)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = " : base(sMessage, InnerException)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.NewLine()
      ' This constructor lets the serialization infrastructure rebuild the exception from
      ' SerializationInfo.
      DTE.ActiveDocument.Selection.Text = "public " & sClassName & "(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = " : base(info, context)"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "{"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "#endregion"
      DTE.ActiveDocument.Selection.NewLine()
      DTE.ActiveDocument.Selection.Text = "}"
      DTE.ActiveDocument.Selection.NewLine()
    Finally
      ' We are done, close the undo context
      DTE.UndoContext.Close()
    End Try

  End Sub

 End Module
End Namespace
