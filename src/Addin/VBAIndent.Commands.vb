Imports Microsoft.Office.Core

Namespace Addin
  Partial Public Class VBAIndent

    ''' <summary>
    ''' One button for each command. AddButton reuses a control whose caption has the same first
    ''' two words, so no two captions share them.
    ''' </summary>
    Private Sub FillCommands()
      ' The first three commands go on ToolsBarName and the rest on AddinMenuName, and Buttons
      ' keeps them in this order.
      Buttons.Add(NewButton(ToolsBarName, "Indent Procedure", "Indent the procedure at the caret", AddressOf IndentProcedure))
      Buttons.Add(NewButton(ToolsBarName, "Indent Module", "Indent the active code module", AddressOf IndentCodeModule))
      ' Auto Indent is also kept in btnAutoIndent, so the class can reach that button directly as
      ' well as through Buttons.
      btnAutoIndent = NewButton(ToolsBarName, "Auto Indent", "Indent a procedure as a new line is typed in it", AddressOf AutoIndent)
      Buttons.Add(btnAutoIndent)
      Buttons.Add(NewButton(AddinMenuName, "Indent Project", "Indent every module of the active project", AddressOf IndentProject))
      Buttons.Add(NewButton(AddinMenuName, "Indent Options", "Line numbers, colons and error handlers", AddressOf ShowIndentOptions))
      Buttons.Add(NewButton(AddinMenuName, "Code Explorer", "Show the Code Explorer", AddressOf ShowCodeExplorer))
      Buttons.Add(NewButton(AddinMenuName, "Add Molecular Weight Module", "Add the MolecularWeight module", AddressOf AddMolecularWeightModule))
      Buttons.Add(NewButton(AddinMenuName, "Insert MMW Module", "Import the MMW module", AddressOf InsertMWC))
      Buttons.Add(NewButton(AddinMenuName, "Insert DB Functions", "Import the NPModule module", AddressOf InsertDBFunctions))
      ' Its tooltip is DisplayName rather than a description of the command.
      Buttons.Add(NewButton(AddinMenuName, "About Office Programming Helper", DisplayName, AddressOf ShowAboutForm))
    End Sub

    ''' <summary>
    ''' Only the bar, caption, tooltip and click handler are set here; the other ButtonInfo fields
    ''' keep their defaults, such as FaceId 0 and ControlType msoControlButton.
    ''' </summary>
    Private Function NewButton(ContainerName As String, ButtonText As String, ToolTip As String, Action As _CommandBarButtonEvents_ClickEventHandler) As ButtonInfo
      Return New ButtonInfo With {.ContainerName = ContainerName, .ButtonText = ButtonText, .ToolTip = ToolTip, .Action = Action}
    End Function

    ''' <summary>
    ''' The signature matches the click event's delegate so AddressOf can hand it to NewButton;
    ''' ShowDialog blocks until the options form closes, and CancelDefault stays False.
    ''' </summary>
    Private Sub ShowIndentOptions(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
      Dim f As New IndentOptions
      f.ShowDialog()
    End Sub

  End Class
End Namespace
