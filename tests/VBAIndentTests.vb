Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Imports OfficeProgrammingHelper

Public Class VBAIndentTests

    ''' <summary>
    ''' The unindented source most tests load as the first module. A comment sits above AddOne, and
    ''' the module ends in Sub Second.
    ''' </summary>
    Private Const Module1 As String =
        "Option Explicit" & vbCrLf &
        "" & vbCrLf &
        "' Adds one" & vbCrLf &
        "Function AddOne(x As Long) As Long" & vbCrLf &
        "AddOne = x + 1" & vbCrLf &
        "End Function" & vbCrLf &
        "" & vbCrLf &
        "Sub Second()" & vbCrLf &
        "If True Then" & vbCrLf &
        "Debug.Print 1" & vbCrLf &
        "End If" & vbCrLf &
        "End Sub"

    ''' <summary>
    ''' The expected form of Sub Second after indenting. A handler is added, the first statement is
    ''' numbered 1 at column one, the If body is nested, and the handler names Module1.Second.
    ''' </summary>
    Private Const Second As String =
        "Sub Second()" & vbCrLf &
        "    On Error GoTo ErrorHandler" & vbCrLf &
        "1   If True Then" & vbCrLf &
        "        Debug.Print 1" & vbCrLf &
        "    End If" & vbCrLf &
        "    Exit Sub" & vbCrLf &
        "ErrorHandler:" & vbCrLf &
        "    Debug.Print ""Error in: Module1.Second."" & Erl & vbNewLine & Err.Description" & vbCrLf &
        "    Debug.Assert False" & vbCrLf &
        "    MsgBox ""Error in: Module1.Second."" & Erl & vbNewLine & Err.Description" & vbCrLf &
        "End Sub"

    <Fact>
    Public Sub ConnectPutsEveryButtonOnItsBarAndDisconnectRemovesThem()
        ' The Editor constructor has already connected the add-in. Captions come back in bar
        ' order, so this also fixes where each button goes relative to the host's own Indent and
        ' Add-In Manager entries.
        Dim Editor As New Editor(Module1)
        Assert.Equal({"Indent", "Indent Procedure", "Indent Module", "Auto Indent"}, Editor.Captions("Edit"))
        Assert.Equal({"Add-In Manager...", "Indent Project", "Indent Options", "Code Explorer", "Add Molecular Weight Module",
                      "Insert MMW Module", "Insert DB Functions", "About Office Programming Helper"}, Editor.Captions("Add-Ins"))
        ' Dispose disconnects as at host shutdown; only the add-in's buttons go and the host's own
        ' stay.
        Editor.Dispose()
        Assert.Equal({"Indent"}, Editor.Captions("Edit"))
        Assert.Equal({"Add-In Manager..."}, Editor.Captions("Add-Ins"))
        ' Loaded again in the same editor, a new instance puts its buttons back.
        Dim Again As IDTExtensibility2 = New Addin.VBAIndent
        Again.OnConnection(Editor.VBE, ext_ConnectMode.ext_cm_Startup, Editor.VBE.Addins(0), Nothing)
        Assert.Equal({"Indent", "Indent Procedure", "Indent Module", "Auto Indent"}, Editor.Captions("Edit"))
        Again.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, Nothing)
    End Sub

    <Fact>
    Public Sub DisconnectLeavesAnotherAddinsControlsWhenItIsNotTheOnlyOne()
        Dim Editor As New Editor(Module1)
        ' A second add-in and a foreign button are added, and disconnecting must leave that button
        ' where it is.
        Editor.VBE.Addins.Add(New Microsoft.Vbe.Interop.AddIn)
        Editor.VBE.CommandBars("Add-Ins").Controls.Add(MsoControlType.msoControlButton).Caption = "Other Tool"
        Editor.Dispose()
        Assert.Equal({"Add-In Manager...", "Other Tool"}, Editor.Captions("Add-Ins"))
        Assert.Equal({"Indent"}, Editor.Captions("Edit"))
    End Sub

    <Fact>
    Public Sub IndentProcedureIndentsOnlyTheProcedureAtTheCaret()
        Using Editor As New Editor(Module1)
            Editor.VBE.ActiveCodePane.SetSelection(10, 1, 10, 1)
            Editor.Click("Indent Procedure")
            Assert.Equal(Module1.Substring(0, Module1.IndexOf("Sub Second")) & Second, Editor.Module(1)(1, 100))
        End Using
    End Sub

    <Fact>
    Public Sub IndentModuleIndentsEveryProcedureThenSaysNoChange()
        Using Editor As New Editor(Module1)
            ' Both answers are armed before the first click. The first run reports Done, and the
            ' second, on text already indented, reports No Change. Seen gets each box's type name,
            ' its text and each control's text, in order.
            Dim Seen = Answer({DialogResult.OK, DialogResult.OK})
            Editor.Click("Indent Module")
            Dim Indented As String = Editor.Module(1)(1, 100)
            Editor.Click("Indent Module")
            Assert.Equal({"MessageBoxForm", "Done", "OK", "MessageBoxForm", "No Change", "OK"}, Seen)
            ' The blank lines between procedures are kept, and the comment stays directly above
            ' the AddOne header.
            Assert.EndsWith(vbCrLf & vbCrLf & Second, Indented)
            Assert.Contains("' Adds one" & vbCrLf & "Function AddOne(x As Long) As Long" & vbCrLf & "    On Error GoTo ErrorHandler" & vbCrLf & "1   AddOne = x + 1", Indented)
        End Using
    End Sub

    <Fact>
    Public Sub IndentProjectIndentsEveryModuleOnlyAfterOk()
        Using Editor As New Editor(Module1, "Sub Other()" & vbCrLf & "x = 1" & vbCrLf & "End Sub")
            ' Cancelling the confirmation must leave every module as it was.
            Answer({DialogResult.Cancel})
            Editor.Click("Indent Project")
            Assert.Equal(Module1, Editor.Module(1)(1, 100))
            Dim Seen = Answer({DialogResult.OK, DialogResult.OK})
            Editor.Click("Indent Project")
            ' Index 5 is the second box's text: the confirmation fills 0 to 3 with its type, its
            ' text and two controls, and the Done box's type is at 4.
            Assert.Equal("Done", Seen(5))
            Assert.EndsWith(Second, Editor.Module(1)(1, 100))
            ' The second module is indented the same way, with its own handler and numbers.
            Assert.StartsWith("Sub Other()" & vbCrLf & "    On Error GoTo ErrorHandler" & vbCrLf & "1   x = 1", Editor.Module(2)(1, 100))
        End Using
    End Sub

    <Fact>
    Public Sub AutoIndentTogglesItsMarkAndSettingAndIndentsATypedLine()
        Using Editor As New Editor("Sub Foo()" & vbCrLf & "x = 1" & vbCrLf & "End Sub")
            Try
                ' Each click flips the setting and the "√ " mark before the caption. Click matches
                ' captions with the mark trimmed, so the same name turns it off again.
                Editor.Click("Auto Indent")
                Assert.True(Settings.Default.AutoIndent)
                Assert.Equal("√ Auto Indent", Editor.Captions("Edit")(3))
                Dim Pane As CodePane = Editor.VBE.ActiveCodePane
                Pane.SetSelection(2, 6, 2, 6)
                Threading.Thread.Sleep(1500)
                Pane.CodeModule.ReplaceLine(2, "x = 1" & vbCrLf)
                Pane.SetSelection(3, 1, 3, 1)
                Threading.Thread.Sleep(1500)
                Assert.Equal("Sub Foo()" & vbCrLf & "    x = 1" & vbCrLf & vbCrLf & "End Sub", Pane.CodeModule(1, 10))
                Dim Line, Column As Integer
                Pane.GetSelection(Line, Column, Nothing, Nothing)
                Assert.Equal({3, 5}, {Line, Column})
            Finally
                ' Switched back in Finally so that the setting is not left on for later tests.
                Editor.Click("Auto Indent")
            End Try
            Assert.False(Settings.Default.AutoIndent)
            Assert.Equal("Auto Indent", Editor.Captions("Edit")(3))
        End Using
    End Sub

    <Fact>
    Public Sub CodeExplorerOpensNoWindowWhileNotAllowedAndItsControlListsTheProcedures()
        Using Editor As New Editor(Module1)
            ' While CodeExplorerAllow is off, the click opens no window and leaves the setting
            ' false.
            Editor.Click("Code Explorer")
            Assert.False(Settings.Default.CodeExplorerAllow)
            Dim DocObj As Object = Nothing
            ' The tool window is created by hand for the CodeExplorer ProgId and initialised
            ' directly. Its tree lists the module, with the procedures under it as
            ' Module.Procedure.
            Dim Window As Window = Editor.VBE.Windows.CreateToolWindow(Editor.VBE.Addins(0), GetType(Addin.CodeExplorer).GetProgId, "Code Explorer", "CCC", DocObj)
            Dim Explorer As Addin.CodeExplorer = DocObj
            Explorer.Initialize(Editor.VBE, Editor.VBE.Addins(0), Window)
            Assert.Equal("Module1", Explorer.Tree.Nodes(0).Text)
            Assert.Equal({"Module1.AddOne", "Module1.Second"}, Explorer.Tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
        End Using
    End Sub

    <Fact>
    Public Sub IndentOptionsBindsTheSettingsAndSavesThemOnClose()
        Using Editor As New Editor(Module1)
            ' Act ticks AddColons on the open dialog before OK. The setting is true afterwards and
            ' still true after Reload, so closing the dialog saved it.
            Dim Seen = Answer({DialogResult.OK}, Sub(Dialog) CType(Dialog, IndentOptions).AddColons.Checked = True)
            Try
                Editor.Click("Indent Options")
                Assert.Equal("IndentOptions", Seen(0))
                Assert.True(Settings.Default.AddColons)
                Settings.Default.Reload()
                Assert.True(Settings.Default.AddColons)
            Finally
                ' Reset and saved, so the saved value does not carry over into other tests.
                Settings.Default.AddColons = False
                Settings.Default.Save()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTitleVersionAndDescription()
        Using Editor As New Editor(Module1)
            Dim Seen = Answer({DialogResult.OK})
            Editor.Click("About Office Programming Helper")
            Assert.Equal("AboutForm", Seen(0))
            ' The second entry must be the title, a version line, a blank line and the
            ' description, joined by CRLF.
            Assert.Equal(MAssembly.AssemblyTitle & vbCrLf & "Version 1.0.0.0" & vbCrLf & vbCrLf & MAssembly.AssemblyDescription, Seen(1))
        End Using
    End Sub

    <Fact>
    Public Sub InsertCommandsAddTheirModulesOnce()
        Using Editor As New Editor(Module1)
            ' Insert MMW is clicked twice, yet only one MMW module must appear; the names follow
            ' the order of insertion.
            Editor.Click("Add Molecular Weight Module")
            Editor.Click("Insert MMW Module")
            Editor.Click("Insert MMW Module")
            Editor.Click("Insert DB Functions")
            Dim Names = Editor.VBE.ActiveVBProject.VBComponents.Cast(Of VBComponent)().Select(Function(c) c.Name)
            Assert.Equal({"Module1", "MolecularWeight", "MMW", "NPModule"}, Names)
            Assert.Contains(vbCrLf & "Public Function MolecularWeight(ByVal Formula As String) As Single" & vbCrLf & "    MolecularWeight = ", Editor.Module(2)(1, 100))
            Assert.StartsWith("' Molecular weight calculator", Editor.Module(3)(1, 100))
            Assert.Contains("Public Sub DateFix(", Editor.Module(4)(1, 100))
        End Using
    End Sub

    <Fact>
    Public Sub MacrosIndentTextThroughCreateObject()
        ' Created by the add-in's ProgId, as a macro would. Outside a module the handler reads
        ' "Error in: .", so it is given Module1's name before comparing with Second.
        Dim Indenter As Object = CreateObject(GetType(Addin.VBAIndent).GetProgId)
        Dim Text As String = Module1.Substring(Module1.IndexOf("Sub Second"))
        Assert.Equal(Second, Indenter.IndentCodeModuleText(Text).Replace("Error in: .", "Error in: Module1."))
        ' With TriState.False and EAdd.False, only indentation is applied: no handler and no
        ' numbers.
        Assert.Equal("Sub Second()" & vbCrLf & "    If True Then" & vbCrLf & "        Debug.Print 1" & vbCrLf & "    End If" & vbCrLf & "End Sub",
                     Indenter.IndentProcedureText(Text, TriState.False, EAdd.False))
    End Sub
End Class
