' Implements a COM-visible add-in for the VBA editor. It adds menu and toolbar buttons that
' reformat code, toggle auto-indent, show a code explorer tool window and insert helper modules,
' and it registers itself under per-user VBE add-in registry keys. OnConnection stores the VBE
' object in a shared field, sets the shared Connected flag, builds a control for each ButtonInfo
' in Buttons, syncs the auto-indent caption and creates the tool window; OnDisconnection reverses
' this. Auto-indent is a polling timer that remembers the last pane, module, caret line and line
' count, and reindents the current procedure in place once both the caret line and the line count
' have changed. The indenting itself is done by CModule and CProcedure, while this class reads and
' writes code-module lines. Option Compare Text makes string = and <> case-insensitive here, but
' .NET StartsWith keeps its own rules.
Option Compare Text

Imports Extensibility
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Namespace Addin
  <Category("VBAAddin")> _
  <Description(VBAIndent.Description)> _
  <ComVisible(True)> _
  <ClassInterface(ClassInterfaceType.AutoDual)> _
  <DisplayName(VBAIndent.DisplayName)> _
  <ClassAddin(EAddin.VBA)> _
  <Guid(VBAIndent.Guid)> _
  Partial Public Class VBAIndent
    Implements IDTExtensibility2

    ''' <summary>
    ''' Captions swept from the bars on disconnect. An entry longer than six characters also matches
    ''' any caption that starts with it, so "Indent " (7 characters) removes a control captioned
    ''' "Indent Procedure".
    ''' </summary>
    Private ControlsCaptionsToDeleteOnExit As String() = New String() {"Add Error", "Indent "}
    ''' <summary>
    ''' The button whose caption AutoIndent prefixes with a check mark while the setting is on. It
    ''' may stay Nothing, and AutoIndent allows for that.
    ''' </summary>
    Private btnAutoIndent As ButtonInfo

#Region "CodeExplorer"
    Private CodeTree As CodeExplorer
#End Region

#Region "AutoIndent"
    ''' <summary>
    ''' Starts disabled with its interval taken from settings. OnConnection and AutoIndent switch it
    ''' on, and its own handler switches it back on while Connected is True.
    ''' </summary>
    Private WithEvents HookTimer As New System.Timers.Timer With {.Enabled = False, .Interval = My.Settings.AutoIndentInterval}
#End Region

    ''' <summary>
    ''' Also forms the CLSID registry key that UnRegister deletes, and is passed to
    ''' DeleteOldVersionKeys during registration.
    ''' </summary>
    Friend Const Guid As String = "AAA00961-AA05-AA92-AAAA-000000000103"
    Public Const DisplayName As String = "Office Programming Helper Indent VB Code"
    Public Const Description As String = "Office Programming Helper Indent VB Code, add lines numbers & errors handlers, expose some .Net features"

#Region "CodeExplorer"
    Private CodeExplorerWindow As Microsoft.Vbe.Interop.Window
#End Region

#Region "Used By Addin & AddinEx"
    Private Const UseTwoWordAsID As Boolean = True
    Protected Const AddinMenuName As String = "Add-Ins"
    Protected Const ToolsBarName As String = "Edit"
    ''' <summary>
    ''' Shared by every instance and set only in OnConnection, so all instances act on the same
    ''' editor once one has connected.
    ''' </summary>
    Friend Shared VBEApplication As Microsoft.Vbe.Interop.VBE
    Protected Addin As Microsoft.Vbe.Interop.AddIn
#End Region

#Region "__Commands Procedures(Not VBA.Sub)"
    ''' <summary>
    ''' Only re-shows the window created by CodeExplorerInitialize; nothing happens if creation was
    ''' disabled in settings or failed.
    ''' </summary>
    Private Sub ShowCodeExplorer(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
      If CodeExplorerWindow IsNot Nothing Then CodeExplorerWindow.Visible = True
    End Sub


    ''' <summary>
    ''' Click handler: the click flips and saves the persisted setting rather than indenting
    ''' anything now.
    ''' </summary>
    Private Sub AutoIndent(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
      AutoIndent(True)
    End Sub

    ''' <summary>
    ''' Switches the timer on on every call, even when the setting is being turned off. With the
    ''' setting off, each tick just exits and re-arms, so turning it off stops indenting but not
    ''' polling. With ChangeState False, as OnConnection calls it, the method only makes the caption
    ''' match the stored setting.
    ''' </summary>
    Private Sub AutoIndent(Optional ByVal ChangeState As Boolean = False)
      Try
        HookTimer.Enabled = True
        If ChangeState Then
          My.Settings.AutoIndent = Not My.Settings.AutoIndent
          My.Settings.Save()
        End If
        If btnAutoIndent IsNot Nothing AndAlso btnAutoIndent.Control IsNot Nothing Then
          Dim Mark As String = "√ "
          Dim caption As String = btnAutoIndent.Control.Caption
          ' The mark is stripped before being reapplied, so repeated toggles never stack it.
          If caption.StartsWith(Mark) Then caption = caption.Substring(Mark.Length)
          ' For a caption "X", the result is "√ X" while the setting is on and plain "X" while it
          ' is off.
          If My.Settings.AutoIndent Then
            btnAutoIndent.Control.Caption = Mark & caption
          Else
            btnAutoIndent.Control.Caption = caption
          End If
        End If
      Catch ex As Exception
        ErrMsg(ex)
      End Try
    End Sub

    Private Sub ShowAboutForm(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
      Dim f As New AboutForm
      f.ShowDialog()
    End Sub

    ''' <summary>
    ''' Adds a new standard module to the active project and fills it with resource text cleaned by
    ''' two regular expressions.
    ''' </summary>
    Private Sub AddMolecularWeightModule()
      Try
        If VBEApplication Is Nothing Then
          MsgBox("Application Is Nothing", MsgBoxStyle.OkOnly)
          Exit Sub
        End If
        ' The module is created before it is renamed and filled, so a failure at a later step
        ' leaves an added module behind and goes to ErrMsg.
        Dim VBComponent As Microsoft.Vbe.Interop.VBComponent = VBEApplication.ActiveVBProject.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule)
        VBComponent.Name = "MolecularWeight"
        Dim c As String = My.Resources.MolecularWeightCalculator
        ' Multiline mode applies ^ and $ per line. The first alternative removes only a line-start
        ' prefix of optional digits, optional colon and spaces followed by "REM-", so "12: REM-Dim
        ' a" keeps "Dim a". The second alternative removes all line text that closes with " REM-"
        ' plus spaces, leaving an empty line.
        Dim RemRegex As New Regex("^((\d+)?:? *REM-|.* REM- *$)", RegexOptions.Multiline)
        c = RemRegex.Replace(c, "")
        ' Strips up to four leading spaces per line; a line indented by six spaces keeps two.
        Dim LeadingSpacesRegex As New Regex("^ {1,4}", RegexOptions.Multiline)
        c = LeadingSpacesRegex.Replace(c, "")
        VBComponent.CodeModule.AddFromString(c)
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Reindents every component of the active project through CModule.IndentApplay. Each
    ''' component's failure is swallowed so the rest still run, and DoEvents lets the editor repaint
    ''' between components.
    ''' </summary>
    Private Sub IndentProject()
      Try
        ' DefaultButton2 makes Cancel the default, so pressing Enter aborts the whole-project
        ' rewrite.
        If Not (MsgBox("This will reformate all code in VB project, undo is not suported", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Ok) Then Exit Sub
        Dim VBProject As Microsoft.Vbe.Interop.VBProject = VBEApplication.ActiveVBProject
        If VBProject Is Nothing Then Exit Sub
        For Each c As Object In VBProject.VBComponents
          Try
            Dim CodeModule As Microsoft.Vbe.Interop.CodeModule = CType(c, Microsoft.Vbe.Interop.VBComponent).CodeModule
            Dim CurrentModule As New CModule(CodeModule)
            CurrentModule.IndentApplay(False)
            Application.DoEvents()
          Catch
          End Try
        Next
        MsgBox("Done", MsgBoxStyle.OkOnly)
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Text-only entry point with no code module attached. It is public on an AutoDual class, so
    ''' COM clients can call it.
    ''' </summary>
    Public Function IndentCodeModuleText(ByVal CodeModuleText As String) As String
      Dim CurrentModule As New CModule(Nothing)
      Return CurrentModule.Indent(CodeModuleText)
    End Function

    ''' <summary>
    ''' Reformats the module shown in the active pane. The module is rewritten only when the
    ''' indented text differs from the current text, and "No Change" is reported otherwise.
    ''' </summary>
    Private Sub IndentCodeModule(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
      Try
        If VBEApplication Is Nothing Then Exit Sub
        Dim CodePane As Microsoft.Vbe.Interop.CodePane = VBEApplication.ActiveCodePane
        If CodePane Is Nothing Then MsgBox("Please select a code window", MsgBoxStyle.OkOnly, DisplayName) : Exit Sub
        Dim OriginalCode As Microsoft.Vbe.Interop.CodeModule = CodePane.CodeModule
        If OriginalCode Is Nothing Then Exit Sub
        Dim CurrentCM As New CModule(OriginalCode)
        Dim CodeText As String = CurrentCM.GetText
        Dim IndentedText As String = CurrentCM.Indent(CodeText)
        If CodeText = IndentedText Then MsgBox("No Change", MsgBoxStyle.OkOnly) : Exit Sub
        OriginalCode.DeleteLines(1, OriginalCode.CountOfLines)
        OriginalCode.InsertLines(1, IndentedText)
        MsgBox("Done", MsgBoxStyle.OkOnly)
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Imports the component from the release startup path unless a component named "MMW" already
    ''' exists. Option Compare Text makes that name check case-insensitive.
    ''' </summary>
    Friend Sub InsertMWC()
      Try
        For Each c As Microsoft.Vbe.Interop.VBComponent In VBEApplication.ActiveVBProject.VBComponents
          If c.Name = "MMW" Then Exit Sub
        Next
        VBEApplication.ActiveVBProject.VBComponents.Import(RegistrationHelper.ReleaseStartupPath & "\MMW.txt")
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Same guard-then-import pattern as InsertMWC, keyed on the component name "NPModule".
    ''' </summary>
    Friend Sub InsertDBFunctions()
      Try
        For Each c As Microsoft.Vbe.Interop.VBComponent In VBEApplication.ActiveVBProject.VBComponents
          If c.Name = "NPModule" Then Exit Sub
        Next
        VBEApplication.ActiveVBProject.VBComponents.Import(RegistrationHelper.ReleaseStartupPath & "\NPModule.txt")
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Text-only procedure formatter. CProcedure gets an empty module name, and both options
    ''' default to UseDefault, which is passed straight through.
    ''' </summary>
    Public Function IndentProcedureText(ByVal ProcedureText As String, _
          Optional ByVal AddErrorHander As TriState = TriState.UseDefault, _
          Optional ByVal AddLinesNumbers As EAdd = EAdd.UseDefault _
          ) As String
      Dim CurrentProcedure As New CProcedure("", ProcedureText)
      Return CurrentProcedure.Indent(AddErrorHander, AddLinesNumbers)
    End Function

    ''' <summary>
    ''' Reformats the procedure under the caret. The whole procedure is replaced when its header or
    ''' footer changed; otherwise only the body lines are replaced, leaving the declaration and end
    ''' lines as they are.
    ''' </summary>
    Private Sub IndentProcedure(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
      Try
        Dim CodePane As Microsoft.Vbe.Interop.CodePane = VBEApplication?.ActiveCodePane
        If CodePane Is Nothing Then Exit Sub
        Dim CodeModule As Microsoft.Vbe.Interop.CodeModule = CodePane.CodeModule
        If CodeModule Is Nothing Then MsgBox("Please select a code window", MsgBoxStyle.OkOnly, DisplayName) : Exit Sub
        Dim SelectionStart As Integer
        Dim _
        StartColumn,
        EndLine,
        EndColumn As Integer
        CodePane.GetSelection(SelectionStart, StartColumn, EndLine, EndColumn)
        ' A multi-line selection is collapsed to its first line and column, so the procedure is
        ' looked up from where the selection began.
        If SelectionStart <> EndLine Then
          EndLine = SelectionStart
          EndColumn = StartColumn
          CodePane.SetSelection(SelectionStart, StartColumn, EndLine, EndColumn)
        End If
        Dim ProcedureKind As Microsoft.Vbe.Interop.vbext_ProcKind
        Dim ProcedureName As String = CodeModule.ProcOfLine(SelectionStart, ProcedureKind)
        If String.IsNullOrEmpty(ProcedureName) Then MsgBox("Please select a procedure", MsgBoxStyle.OkOnly) : Exit Sub
        ' May change ProcedureKind by reference to a property accessor kind, so the following
        ' ProcCountLines call uses the kind that was actually found.
        Dim StartLine As Integer = ProcStartLine(CodeModule, SelectionStart, ProcedureName, ProcedureKind)
        If StartLine = -1 Then
          ErrMsg("fail to get ProcedureStartLine")
          Exit Sub
        End If
        Dim ProcCountLines As Integer = CodeModule.ProcCountLines(ProcedureName, ProcedureKind)
        Dim OldProcedure As String = CodeModule.Lines(StartLine, ProcCountLines)
        Dim CurrentProcedure As New CProcedure(CodeModule.Name, OldProcedure)
        Dim NewProcedure As String = CurrentProcedure.Indent(TriState.UseDefault, EAdd.UseDefault)
        If CurrentProcedure.HeaderFooterChanged Then
          CodeModule.DeleteLines(StartLine, ProcCountLines)
          CodeModule.InsertLines(StartLine, NewProcedure)
        ElseIf CurrentProcedure.ProcedureChanged Then
          If CurrentProcedure.ProcBodyLineRelatie < 1 Then Exit Sub
          If CurrentProcedure.EnderAndFooterLines < 1 Then Exit Sub
          Dim BodyStartLine As Integer = StartLine + CurrentProcedure.ProcBodyLineRelatie
          Dim _
          BodyCountLines As Integer = CurrentProcedure.ProcCountLines - CurrentProcedure.ProcBodyLineRelatie - CurrentProcedure.EnderAndFooterLines

          ' A negative count leaves the module untouched.
          If BodyCountLines < 0 Then
            If DebugInVisualStudio() Then Stop
            Exit Sub
          End If
          CodeModule.DeleteLines(BodyStartLine, BodyCountLines)
          CodeModule.InsertLines(BodyStartLine, CurrentProcedure.BodyText)
        End If
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Returns the first line of the named procedure, or -1. A direct lookup with the given kind is
    ''' tried first. For a plain procedure kind that fails, the Let, Set and Get accessors of the
    ''' same name are probed, and the nearest start at or above the caret is chosen. The matching
    ''' kind is written back through ProcedureKind.
    ''' </summary>
    Private Function ProcStartLine( _
          CodeModule As Microsoft.Vbe.Interop.CodeModule _
          , ByVal SelectionStart As Integer _
          , ByVal ProcedureName As String _
          , ByRef ProcedureKind As Microsoft.Vbe.Interop.vbext_ProcKind _
          ) As Integer
      Dim StartLine As Integer = -1
      Try
        StartLine = CodeModule.ProcStartLine(ProcedureName, ProcedureKind)
        If StartLine <> -1 Then Return StartLine
      Catch
      End Try
      ' Any kind but vbext_pk_Proc is a property accessor that the module already failed to locate,
      ' so there is nothing else to try.
      If ProcedureKind <> Microsoft.Vbe.Interop.vbext_ProcKind.vbext_pk_Proc Then
        ErrMsg("Can not get ProcedureStartLine")
        Return -1
      End If
      ' cosidering that if ProcedureKind = vbext_pk_Proc then failed call of
      ' Me.CodeModule.ProcStartLine(ProcedureName, ProcedureKind)
      ' may be caused by there are 3 procedures in same name
      Dim ProcStartLines As Integer() = New Integer() {Int32.MaxValue, Int32.MaxValue, Int32.MaxValue}
      Dim Distance As Integer() = New Integer() {Int32.MaxValue, Int32.MaxValue, Int32.MaxValue}
      Dim ProcedureKindTypes As Microsoft.Vbe.Interop.vbext_ProcKind() = {Microsoft.Vbe.Interop.vbext_ProcKind.vbext_pk_Let, _
                                                                          Microsoft.Vbe.Interop.vbext_ProcKind.vbext_pk_Set, _
                                                                          Microsoft.Vbe.Interop.vbext_ProcKind.vbext_pk_Get}
      For i As Integer = 0 To 2
        Try
          ProcStartLines(i) = CodeModule.ProcStartLine(ProcedureName, ProcedureKindTypes(i))
          ' A start below the caret keeps distance MaxValue, as a failed probe does.
          If SelectionStart >= ProcStartLines(i) Then Distance(i) = SelectionStart - ProcStartLines(i)
        Catch
        End Try
      Next
      Dim MinDistance As Integer = Distance.Min
      Dim MinDistanceIndex As Integer
      ' Equal distances keep the later index, in the order Let, Set, Get.
      For i As Integer = 0 To 2
        If Distance(i) = MinDistance Then MinDistanceIndex = i
      Next
      ' The result is -1 when the chosen probe threw and its start stayed at MaxValue.
      If ProcStartLines(MinDistanceIndex) <> Int32.MaxValue Then
        ProcedureKind = ProcedureKindTypes(MinDistanceIndex)
        Return ProcStartLines(MinDistanceIndex)
      End If
      Return -1
    End Function

    ''' <summary>
    ''' Called by the timer to reindent the procedure holding the caret. It acts only when there is
    ''' no selection and the caret is below the procedure's first line. Changed lines are replaced
    ''' one at a time rather than rewriting the whole procedure, and the caret is then put back.
    ''' </summary>
    Private Sub IndentProcedureLines()
      Try
        Dim CodePane As Microsoft.Vbe.Interop.CodePane = VBEApplication?.ActiveCodePane
        If CodePane Is Nothing Then Exit Sub
        Dim CodeModule As Microsoft.Vbe.Interop.CodeModule = CodePane.CodeModule
        If CodeModule Is Nothing Then Exit Sub
        Dim SelectionStart As Integer
        Dim _
        StartColumn,
        EndLine,
        EndColumn As Integer
        CodePane.GetSelection(SelectionStart, StartColumn, EndLine, EndColumn)
        If SelectionStart <> EndLine OrElse
        StartColumn <> EndColumn Then Exit Sub
        Dim ProcedureKind As Microsoft.Vbe.Interop.vbext_ProcKind
        Dim ProcedureName As String = CodeModule.ProcOfLine(SelectionStart, ProcedureKind)
        If String.IsNullOrEmpty(ProcedureName) Then Exit Sub
        Dim StartLine As Integer = ProcStartLine(CodeModule, SelectionStart, ProcedureName, ProcedureKind)
        If StartLine = -1 Then
          ErrMsg("fail to get ProcedureStartLine")
          Exit Sub
        End If
        Dim RelationToSelectionStartLine As Integer = SelectionStart - StartLine
        ' Zero means the caret is on the procedure's first line, and nothing is done.
        If RelationToSelectionStartLine = 0 Then Exit Sub
        Dim ProcCountLines As Integer = CodeModule.ProcCountLines(ProcedureName, ProcedureKind)
        Dim OldProcedure As String = CodeModule.Lines(StartLine, ProcCountLines)
        Dim OldProcedureLines As String() = CStatment.LinesSplitRegex.Split(OldProcedure)
        Dim CurrentProcedure As New CProcedure(CodeModule.Name, OldProcedure)
        ErrMsg($"'{OldProcedure}'")
        ' Auto-indent uses its own settings; a UseDefault line-number option is narrowed to
        ' IfUsedInCode.
        Dim AddErrorsHandlers As TriState = CType(My.Settings.AutoIndentAddErrorsHandlers, TriState)
        Dim AddLinesNumbers As EAdd = My.Settings.AutoIndentAddLinesNumbers
        If AddLinesNumbers = EAdd.UseDefault Then AddLinesNumbers = EAdd.IfUsedInCode
        Dim NewProcedure As String = CurrentProcedure.Indent(AddErrorsHandlers, AddLinesNumbers)
        ErrMsg($"'{NewProcedure}'")
        If Not CurrentProcedure.ProcedureChanged Then Exit Sub
        Dim NewProcedureLines As String() = CStatment.LinesSplitRegex.Split(NewProcedure)
        Dim i As Integer
        ' Compares at most ProcCountLines lines and stops at the end of the shorter array. Only
        ' lines that differ after trimming trailing whitespace are rewritten. After the loop, i is
        ' the first index that was not compared.
        For i = 0 To ProcCountLines - 1
          If i > UBound(NewProcedureLines) OrElse i > UBound(OldProcedureLines) Then Exit For
          If OldProcedureLines(i) Is Nothing Then OldProcedureLines(i) = ""
          If NewProcedureLines(i) Is Nothing Then NewProcedureLines(i) = ""
          If NewProcedureLines(i).TrimEnd <> OldProcedureLines(i).TrimEnd Then
            CodeModule.ReplaceLine(StartLine + i, NewProcedureLines(i))
          End If
        Next 'ProcCountLines
        Dim CodeStartColumn As Integer = CStatment.CodeStartColumn(NewProcedureLines(SelectionStart - StartLine - 1))
        If StartColumn < CodeStartColumn Then StartColumn = CodeStartColumn
        Dim sb As New Text.StringBuilder
        ' New lines beyond the compared range that are not blank are joined and inserted right
        ' after the old procedure's last line; blank ones are dropped.
        For i = i To UBound(NewProcedureLines)
          If Not String.IsNullOrWhiteSpace(NewProcedureLines(i)) Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.Append(NewProcedureLines(i))
          End If
        Next
        CodeModule.InsertLines(StartLine + ProcCountLines, sb.ToString)
        ' The caret returns to its line at the adjusted column, or to column 1 if that column is
        ' rejected.
        Try
          CodePane.SetSelection(SelectionStart, StartColumn, SelectionStart, StartColumn)
        Catch
          Try
            CodePane.SetSelection(SelectionStart, 1, SelectionStart, 1)
          Catch
          End Try
        End Try
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub
#End Region

#Region "CodeExplorer"
    ''' <summary>
    ''' Runs only when settings allow it and no explorer exists yet. CreateToolWindow returns the
    ''' window and, through DocObj, the hosted control, which becomes CodeTree and is initialised
    ''' with the editor, the add-in and the window.
    ''' </summary>
    Private Sub CodeExplorerInitialize()
      If My.Settings.CodeExplorerAllow Then
        If CodeTree Is Nothing Then
          Dim ProgId As String = GetType(CodeExplorer).GetProgId
          Dim DocObj As Object = Nothing
          Try
            CodeExplorerWindow = VBEApplication.Windows.CreateToolWindow(Addin, ProgId, "Code Explorer", "CCC", DocObj)
          Catch ex As Exception
            If ErrMsg(ex) Then Stop
          End Try
          If CodeExplorerWindow Is Nothing Then
            If ErrMsg("CodeExplorerCOM Is Nothing") Then Stop : Exit Sub
          Else
            CodeExplorerWindow.Visible = True
            If DocObj Is Nothing Then
              If ErrMsg("DocObj Is Nothing") Then Stop : Exit Sub
            Else
              Try
                CodeTree = DocObj
              Catch ex As Exception
                If ErrMsg(ex) Then Stop
              End Try
              CodeTree.Initialize(VBEApplication, Addin, CodeExplorerWindow)
            End If
          End If
        End If
      End If
    End Sub
#End Region

    ''' <summary>
    ''' Runs on a thread-pool timer. The timer is switched off on entry so a slow pass cannot
    ''' overlap the next tick, and every exit path below switches it back on while the add-in is
    ''' connected. A failed tick only logs, so auto-indent keeps polling.
    ''' </summary>
    Private Sub HookTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles HookTimer.Elapsed
      ' Static locals persist across ticks for this instance: the pane, module, caret line and
      ' line count seen on the previous tick, with -1 meaning no baseline yet.
      Static LastCodePane As Microsoft.Vbe.Interop.CodePane
      Static LastCodeModule As Microsoft.Vbe.Interop.CodeModule
      Static LastSelStartLine As Integer
      Static LastCodeModuleCountOfLines As Integer
      Try
        HookTimer.Enabled = False
        ' With no editor, the baseline is cleared so the first tick after reconnecting does not
        ' compare against stale values.
        If VBEApplication Is Nothing Then
          LastSelStartLine = -1
          LastCodeModuleCountOfLines = -1
          LastCodeModule = Nothing
          LastCodePane = Nothing
          HookTimer.Enabled = Connected : Exit Sub
        End If
        If Not My.Settings.AutoIndent Then HookTimer.Enabled = Connected : Exit Sub
        Dim CodePane As Microsoft.Vbe.Interop.CodePane = Nothing
        Try
          CodePane = VBEApplication?.ActiveCodePane
        Catch
        End Try
        If CodePane Is Nothing Then HookTimer.Enabled = Connected : Exit Sub
        Dim CodeModule As Microsoft.Vbe.Interop.CodeModule = CodePane?.CodeModule
        Dim CodeModuleCountOfLines As Integer = If(CodeModule?.CountOfLines, -1)
        Dim SelStartLine As Integer = -1
        ' A different pane or module becomes the new baseline, and indenting waits at least one
        ' more tick.
        If CodePane Is Nothing OrElse
          CodeModule Is Nothing OrElse
          CodePane IsNot LastCodePane OrElse
          CodeModule IsNot LastCodeModule Then
          LastSelStartLine = -1
          LastCodeModuleCountOfLines = -1
          LastCodeModule = CodeModule
          LastCodePane = CodePane
          HookTimer.Enabled = Connected : Exit Sub
        End If
        Dim SelStartColumn As Integer
        CodePane.GetSelection(SelStartLine, SelStartColumn, Nothing, Nothing)
        If CodeModuleCountOfLines = LastCodeModuleCountOfLines OrElse
          SelStartLine = LastSelStartLine OrElse
          SelStartLine <= 0 OrElse
          LastSelStartLine <= 0 OrElse
          LastCodeModuleCountOfLines <= 0 Then
          LastSelStartLine = SelStartLine
          LastCodeModuleCountOfLines = CodeModuleCountOfLines
          LastCodeModule = CodeModule
          LastCodePane = CodePane
          HookTimer.Enabled = Connected : Exit Sub
        End If
        IndentProcedureLines()
        ' Caret and line count are read again after the edit, so the indent pass's own changes do
        ' not trigger another pass on the next tick.
        CodePane.GetSelection(SelStartLine, SelStartColumn, Nothing, Nothing)
        CodeModuleCountOfLines = If(CodeModule?.CountOfLines, -1)
        LastSelStartLine = SelStartLine
        LastCodeModuleCountOfLines = CodeModuleCountOfLines
        LastCodeModule = CodeModule
        LastCodePane = CodePane
      Catch ex As Exception
        ErrMsg(ex)
      End Try
      ' Exit Sub leaves before this line, which is why each early exit re-arms the timer itself.
      ' This line covers the normal path and the exception path.
      HookTimer.Enabled = Connected
    End Sub


#Region "Registration"
    ''' <summary>
    ''' COM unregistration hook. It deletes the class and ProgId keys and this add-in's VBE keys,
    ''' then sweeps both VBE add-in lists in every registry view for entries named after the listed
    ''' add-in names.
    ''' </summary>
    <ComUnregisterFunction()> _
    Friend Shared Sub UnRegister(ByVal t As Type)
      Try
        Dim ProgId As String = t.GetProgId()
        If String.IsNullOrEmpty(ProgId) Then ProgId = GetType(VBAIndent).FullName
        MRegistry.DeleteSubKeyEx(RegistryHive.ClassesRoot, $"CLSID\{{{Guid}}}")
        MRegistry.DeleteSubKeyEx(RegistryHive.ClassesRoot, ProgId)
        MRegistry.DeleteSubKeyEx(RegistryHive.CurrentUser, "Software\Microsoft\VBA\VBE\6.0\Addins64\" & ProgId)
        MRegistry.DeleteSubKeyEx(RegistryHive.CurrentUser, "Software\Microsoft\VBA\VBE\6.0\Addins\" & ProgId)
        '_____________________________________________________________
        Dim RemovesSubKeyNames As New List(Of String)
        RemovesSubKeyNames.Add("OfficeProgrammingHelper")
        Dim SId As String = "Office'Programming'Helper"
        ' Stripping the apostrophes yields the name already added, so the Contains check skips the
        ' duplicate.
        SId = Replace(SId, "'", "")
        If Not RemovesSubKeyNames.Contains(SId) Then RemovesSubKeyNames.Add(SId)
        ' Before Version 10010 
        SId = "VBA'Ext'end" : SId = Replace(SId, "'", "") : If Not RemovesSubKeyNames.Contains(SId) Then RemovesSubKeyNames.Add(SId)
        Dim RegistryViews As RegistryView()
        If Environment.Is64BitOperatingSystem Then RegistryViews = {RegistryView.Registry32, RegistryView.Registry64} _
        Else RegistryViews = {RegistryView.Registry32}
        For Each RegistryView As RegistryView In RegistryViews
          Dim baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView)
          For Each subKeyName As String In {"Software\Microsoft\VBA\VBE\6.0\Addins64", _
                                            "Software\Microsoft\VBA\VBE\6.0\Addins"}
            Using AddinsKey As RegistryKey = baseKey.OpenSubKey(subKeyName, True)
              If AddinsKey IsNot Nothing Then
                Dim SubKeyNames As String() = AddinsKey.GetSubKeyNames()
                For Each RemoveIt As String In SubKeyNames
                  Dim Deleted As Boolean = False
                  For Each SName As String In RemovesSubKeyNames
                    ' Matches an exact name or a name followed by a dot, so
                    ' "OfficeProgrammingHelper.Connect" is removed. The = comparison ignores case
                    ' under Option Compare Text, while StartsWith does not.
                    If RemoveIt = SName OrElse RemoveIt.StartsWith(SName & ".") Then
                      Deleted = True
                      Exit For
                    End If
                  Next
                  If Deleted Then
                    AddinsKey.DeleteSubKeyTree(RemoveIt, throwOnMissingSubKey:=False)
                    AddinsKey.DeleteSubKey(RemoveIt, False)
                  End If
                Next
              End If
            End Using
          Next
          baseKey.Close()
        Next
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    Protected Overridable Sub OnReferenceItemRemoved(ByVal Reference As Microsoft.Vbe.Interop.Reference)

    End Sub

    Protected Overridable Sub BootAddin()

    End Sub


    ''' <summary>
    ''' COM registration hook. It writes the VBE add-in key under Addins, and also Addins64 on a
    ''' 64-bit OS, in each registry view of the current user.
    ''' </summary>
    <ComRegisterFunction()> _
    Friend Shared Sub Register(ByVal t As Type)
      Try
        Dim ProgId As String = t.GetProgId
        If String.IsNullOrEmpty(ProgId) Then ProgId = GetType(VBAIndent).FullName
        RegistrationHelper.DeleteOldVersionKeys(Guid)
        Dim ldAddinKeys As New List(Of String)
        ldAddinKeys.Add("Software\Microsoft\VBA\VBE\6.0\Addins\" & ProgId)
        If Environment.Is64BitOperatingSystem Then _
        ldAddinKeys.Add("Software\Microsoft\VBA\VBE\6.0\Addins64\" & ProgId)
        Dim RegistryViews As RegistryView()
        If Environment.Is64BitOperatingSystem Then RegistryViews = {RegistryView.Registry32, RegistryView.Registry64} _
        Else RegistryViews = {RegistryView.Registry32}
        For Each RegistryView As RegistryView In RegistryViews
          Dim baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView)
          For Each AddinKeyAddress As String In ldAddinKeys
            ' CreateSubKey opens an existing key or creates it, so registering again overwrites
            ' the four values.
            Dim AddinCurrentUser As RegistryKey = baseKey.CreateSubKey(AddinKeyAddress)
            AddinCurrentUser.SetValue("CommandLineSafe", &H0, RegistryValueKind.DWord)
            ' LoadBehavior 3 combines the loaded and load-at-startup flags; CommandLineSafe 0
            ' marks the add-in as not command-line safe.
            AddinCurrentUser.SetValue("LoadBehavior", &H3, RegistryValueKind.DWord)
            AddinCurrentUser.SetValue("FriendlyName", t.GetDisplayName)
            AddinCurrentUser.SetValue("Description", t.GetDescription)
            AddinCurrentUser.Close()
          Next
        Next
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub
#End Region


#Region "__Members"
    Protected WithEvents AddinMenuEvents As Microsoft.Vbe.Interop.CommandBarEvents
    Private MenuBarControls As Microsoft.Office.Core.CommandBarControls
    Private ToolBarControls As Microsoft.Office.Core.CommandBarControls
    Protected Buttons As New List(Of ButtonInfo)
    ''' <summary>
    ''' Shared across instances. OnConnection uses it to refuse a second connection, and the timer
    ''' handler uses it to decide whether to re-arm.
    ''' </summary>
    Private Shared Connected As Boolean

    ''' <summary>
    ''' Caches the control collections of the two named command bars once. A bar that comes back
    ''' Nothing is reported and retried on a later call, and an exception from CommandBars lands in
    ''' the Catch.
    ''' </summary>
    Protected Sub GetMenuAndToolsBar()
      If VBEApplication IsNot Nothing Then
        Try
          If MenuBarControls Is Nothing Then
            MenuBarControls = VBEApplication.CommandBars(AddinMenuName)?.Controls
            If MenuBarControls Is Nothing Then
              ErrMsg("MenuBarControls is nothing in VBAIndent.GetMenuAndToolsBar")
              ErrMsg("AddinMenuName:" & AddinMenuName)
            End If
          End If
          If ToolBarControls Is Nothing Then
            ToolBarControls = VBEApplication.CommandBars(ToolsBarName)?.Controls
            If ToolBarControls Is Nothing Then
              ErrMsg("ToolBarControls is nothing in VBAIndent.GetMenuAndToolsBar")
              ErrMsg("ToolBarControls:" & ToolsBarName)
            End If
          End If
        Catch ex As Exception
          ErrMsg("VBInstance.CommandBars Is Not Accessed")
          ErrMsg(ex)
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Creates or reuses the control for one ButtonInfo and attaches its click handler. Added is
    ''' set before any lookup, so each ButtonInfo is processed at most once, even if a later step
    ''' fails.
    ''' </summary>
    Protected Sub AddButton(ByVal ButtonInfo As ButtonInfo)
      ' Running count of controls this instance has created, appended to "OPH" when a new control
      ' is set up.
      Static AddedControlsCount As Integer
      Try
        If VBEApplication Is Nothing Then
          ErrMsg("Application Is Nothing in VBAIndent.AddButton")
          Exit Sub
        End If
        If ButtonInfo Is Nothing Then
          ErrMsg("ButtonInfo Is Nothing in VBAIndent.AddButton")
          Exit Sub
        End If
        If ButtonInfo.Added Then Exit Sub
        ButtonInfo.Added = True
        ' An unrecognised container name is reported and falls back to the menu bar.
        If ButtonInfo.ContainerControls Is Nothing Then
          GetMenuAndToolsBar()
          If ButtonInfo.ContainerName = ToolsBarName Then
            ButtonInfo.ContainerControls = ToolBarControls
          ElseIf ButtonInfo.ContainerName = AddinMenuName Then
            ButtonInfo.ContainerControls = MenuBarControls
          Else
            ErrMsg("ContainerName:" & ButtonInfo.ContainerName)
            ButtonInfo.ContainerControls = MenuBarControls
          End If
        End If
        If ButtonInfo.ContainerControls Is Nothing Then
          ErrMsg("ContainerControls Is Nothing in VBAIndent.AddButton")
          Exit Sub
        End If
        ' The first two words of the button text, so "Indent Procedure Now" gives "Indent
        ' Procedure" and a single word stays whole. Blank text leaves "", which matches any
        ' control with a blank caption.
        Dim ButtonTwoWords As String = ""
        Dim SpaceIndex As Integer
        If Not String.IsNullOrWhiteSpace(ButtonInfo.ButtonText) Then
          SpaceIndex = ButtonInfo.ButtonText.IndexOf(" "c)
          If SpaceIndex >= 0 Then SpaceIndex = ButtonInfo.ButtonText.IndexOf(" "c, SpaceIndex + 1)
          ButtonTwoWords = If(SpaceIndex < 0, ButtonInfo.ButtonText, ButtonInfo.ButtonText.Substring(0, SpaceIndex))
        End If
        ' Only non-built-in controls are reused, matched by Id, exact caption or the same first
        ' two words. A two-word match also takes the existing control's Id.
        For Each CurrentControl As Microsoft.Office.Core.CommandBarControl In ButtonInfo.ContainerControls
          If Not CurrentControl.BuiltIn Then
            If CurrentControl.Id = ButtonInfo.ID OrElse CurrentControl.Caption = ButtonInfo.ButtonText Then
              ButtonInfo.Control = CurrentControl
              Exit For
            End If
            Dim CaptionTwoWords As String = ""
            If Not String.IsNullOrWhiteSpace(CurrentControl.Caption) Then
              Dim CaptionSpaceIndex As Integer = CurrentControl.Caption.IndexOf(" "c)
              If CaptionSpaceIndex >= 0 Then CaptionSpaceIndex = CurrentControl.Caption.IndexOf(" "c, CaptionSpaceIndex + 1)
              CaptionTwoWords = If(CaptionSpaceIndex < 0, CurrentControl.Caption, CurrentControl.Caption.Substring(0, CaptionSpaceIndex))
            End If
            If CaptionTwoWords = ButtonTwoWords Then
              ButtonInfo.Control = CurrentControl
              ButtonInfo.ID = CurrentControl.Id
              Exit For
            End If
          End If
        Next
        If ButtonInfo.Control Is Nothing Then
          AddedControlsCount += 1
          ' The fifth argument of Add is Temporary, so Office drops the control when the host
          ' closes, in addition to the removal done on disconnect.
          ButtonInfo.Control = ButtonInfo.ContainerControls.Add(ButtonInfo.ControlType, , , , True)
          ButtonInfo.ID = ButtonInfo.Control.Id
          ButtonInfo.Control.Enabled = True
          ButtonInfo.Control.Visible = True
          Dim CommandButton As Microsoft.Office.Core.CommandBarButton
          Try
            ButtonInfo.Control(System.Reflection.Missing.Value) = "OPH" & AddedControlsCount
          Catch ex As Exception
            If ErrMsg(ex) Then Stop
          End Try
          CommandButton = CType(ButtonInfo.Control, Microsoft.Office.Core.CommandBarButton)
          ' FaceId 0 keeps the control's default icon.
          If ButtonInfo.FaceId <> 0 Then CommandButton.FaceId = ButtonInfo.FaceId
          ButtonInfo.Control.TooltipText = ButtonInfo.ToolTip
          ButtonInfo.Control.Caption = ButtonInfo.ButtonText
          ButtonInfo.Control.DescriptionText = ButtonInfo.ToolTip
        End If
        If ButtonInfo.ControlType = Microsoft.Office.Core.MsoControlType.msoControlButton Then
          ' Runs for both reused and new button controls; the Added guard stops the handler being
          ' attached twice.
          AddHandler CType(ButtonInfo.Control, Microsoft.Office.Core.CommandBarButton).Click, ButtonInfo.Action
        End If
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Detaches the click handler and deletes the control, each step in its own Try so a failure to
    ''' detach does not prevent the delete.
    ''' </summary>
    Protected Sub Delete(ByVal ButtonInfo As ButtonInfo)
      Try
        If ButtonInfo Is Nothing OrElse ButtonInfo.Control Is Nothing Then Exit Sub
        With ButtonInfo
          If .ControlType = Microsoft.Office.Core.MsoControlType.msoControlButton Then
            Try
              RemoveHandler CType(.Control, Microsoft.Office.Core.CommandBarButton).Click, ButtonInfo.Action
            Catch
            End Try
          End If
        End With
        Try
          ButtonInfo?.Control?.Delete()
        Catch
        End Try
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    ''' <summary>
    ''' Overloads for callers outside the editor's add-in manager. They pass external mode and
    ''' Nothing, so Addin ends up Nothing.
    ''' </summary>
    Public Overridable Sub OnConnection(ByVal Application As Object)
      OnConnection(Application, ext_ConnectMode.ext_cm_External, Nothing, Nothing)
    End Sub

    Public Overridable Sub OnDisconnection()
      OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, Nothing)
    End Sub

    ''' <summary>
    ''' Exceptions from FillCommands are swallowed so the COM construction of the add-in never
    ''' fails.
    ''' </summary>
    Public Sub New()
      Try
        FillCommands()
      Catch ex As Exception
      End Try
    End Sub

    Public Sub OnConnection(ByVal vApplication As Object, ByVal ConnectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection
      Try
        ' The flag is shared by all instances, so only one connection at a time in the process
        ' builds buttons, starts the timer and creates the tool window.
        If Connected Then Exit Sub
        Connected = True
        ' Set before the add-in cast, so the shared editor reference is stored even if that cast
        ' fails.
        VBEApplication = CType(vApplication, Microsoft.Vbe.Interop.VBE)
        Try
          Addin = CType(addInInst, Microsoft.Vbe.Interop.AddIn)
        Catch ex As Exception
          ErrMsg("Can't Cast addInInst to VBE.AddIn")
          If ErrMsg(ex) Then Stop
          Exit Sub
        End Try
        HookTimer.Enabled = True
        GetMenuAndToolsBar()
        If Buttons Is Nothing Then Exit Sub
        For Each CurrentButton As ButtonInfo In Buttons
          Try
            AddButton(CurrentButton)
          Catch ex As ArgumentException
            If ErrMsg(ex) Then Stop
          End Try
        Next
        ' Syncs the check mark with the saved setting without toggling it.
        AutoIndent(False)
        CodeExplorerInitialize()
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    Private Sub ExternalEdit()
      Dim VBProject As Microsoft.Vbe.Interop.VBProject = VBEApplication?.ActiveVBProject
      If VBProject Is Nothing Then Exit Sub
      Dim CodePane As Microsoft.Vbe.Interop.CodePane = VBEApplication?.ActiveCodePane
      If CodePane Is Nothing Then Exit Sub
      For Each c As Object In VBProject.VBComponents
        Try
          Dim CodeModule As Microsoft.Vbe.Interop.CodeModule = CType(c, Microsoft.Vbe.Interop.CodePane).CodeModule
          ErrMsg("m02")
          Application.DoEvents()
        Catch
        End Try
      Next
    End Sub

    ''' <summary>
    ''' Returns "" when the shared instance is Nothing or the call throws.
    ''' </summary>
    Friend Function ApplicationName() As String
      Try
        Return If(OfficeSharedAddin.Instance?.ApplicationName(), "")
      Catch ex As Exception
        Return ""
      End Try
    End Function

    ''' <summary>
    ''' Clears Connected and stops the timer first, so a tick already running does not re-arm it. It
    ''' then deletes each button and sweeps both bars.
    ''' </summary>
    Protected Overridable Sub OnDisconnection(ByVal disconnectMode As ext_DisconnectMode, ByRef custom As System.Array) Implements IDTExtensibility2.OnDisconnection
      Dim CurrentButtonIndex As Integer
      Try
        Connected = False
        HookTimer.Enabled = False
        If VBEApplication Is Nothing Then Exit Sub
        If MenuBarControls Is Nothing Then GetMenuAndToolsBar()
        ' The bar sweep below runs once for each entry in Buttons.
        For CurrentButtonIndex = Buttons.Count - 1 To 0 Step -1
          Dim ButtonInfo As ButtonInfo = Buttons(CurrentButtonIndex)
          Try
            Delete(ButtonInfo)
          Catch ex As Exception
            If ErrMsg(ex) Then Stop
          End Try
          Dim Controls As Microsoft.Office.Core.CommandBarControls() = {ToolBarControls, MenuBarControls}
          For Each CurrentControls As Microsoft.Office.Core.CommandBarControls In Controls
            If CurrentControls Is Nothing Then Continue For
            ' Bar collections are 1-based and shift down as items are deleted, so walking from
            ' Count to 1 never skips an item.
            For CurrentControlIndex As Integer = CurrentControls.Count To 1 Step -1
              Dim CurrentControl As Microsoft.Office.Core.CommandBarControl = CurrentControls(CurrentControlIndex)
              Dim DeleteCurrentControl As Boolean = False
              ' When this is the only add-in loaded in the editor, every non-built-in control is
              ' removed. Otherwise only captions matching a button's text or the exit list are
              ' removed.
              If VBEApplication.Addins.Count = 1 AndAlso CurrentControl.BuiltIn = False Then
                DeleteCurrentControl = True
              ElseIf Buttons.Exists(Function(x) x.ButtonText = CurrentControl.Caption) Then
                DeleteCurrentControl = True
              ElseIf If(ControlsCaptionsToDeleteOnExit.FirstOrDefault(Function(x) x = CurrentControl.Caption OrElse (Len(x) > 6 AndAlso CurrentControl.Caption.StartsWith(x))), "") <> "" Then
                DeleteCurrentControl = True
              Else
                DeleteCurrentControl = False
              End If
              If DeleteCurrentControl Then
                CurrentControl.Delete()
              End If
            Next
          Next
        Next
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      End Try
    End Sub

    Protected Overridable Sub OnAddInsUpdate(ByRef custom As System.Array)

    End Sub

    Protected Overridable Sub OnStartupComplete(ByRef custom As System.Array)

    End Sub

    Protected Overridable Sub OnBeginShutdown(ByRef custom As System.Array)

    End Sub

    ''' <summary>
    ''' The three explicit interface members below forward to overridable hooks, so a derived class
    ''' can react to these events without reimplementing the interface.
    ''' </summary>
    Private Sub IDTExtensibility2_OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
      Me.OnAddInsUpdate(custom)
    End Sub

    Private Sub IDTExtensibility2_OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
      Me.OnStartupComplete(custom)
    End Sub

    Private Sub IDTExtensibility2_OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
      Me.OnBeginShutdown(custom)
    End Sub
#End Region

  End Class
End Namespace
