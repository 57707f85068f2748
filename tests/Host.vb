Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop

''' <summary>
''' The host's part in the tests: a stand-in editor whose project holds the given modules, the
''' first in the active code pane, with Addin.VBAIndent connected as the editor connects it.
''' </summary>
Friend Class Editor
    Implements IDisposable

    Public ReadOnly VBE As New VBE
    Public ReadOnly Addin As New OfficeProgrammingHelper.Addin.VBAIndent

    Public Sub New(ParamArray Modules As String())
        For Each Code As String In Modules
            VBE.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule).CodeModule.AddFromString(Code)
        Next
        If Modules.Length > 0 Then VBE.ActiveCodePane = [Module](1).CodePane
        VBE.Addins.Add(New Microsoft.Vbe.Interop.AddIn)
        CType(Addin, IDTExtensibility2).OnConnection(VBE, ext_ConnectMode.ext_cm_Startup, VBE.Addins(0), Nothing)
    End Sub

    Public Function [Module](Index As Integer) As CodeModule
        Return VBE.ActiveVBProject.VBComponents.Cast(Of VBComponent)()(Index - 1).CodeModule
    End Function

    Public Function Captions(Bar As String) As String()
        Return VBE.CommandBars(Bar).Controls.Cast(Of CommandBarControl)().Select(Function(c) c.Caption).ToArray()
    End Function

    ''' <summary>
    ''' Clicks the button whose caption, without the "√ " mark, is Caption.
    ''' </summary>
    Public Sub Click(Caption As String)
        Dim Buttons = From Bar As CommandBar In VBE.CommandBars, Control As CommandBarControl In Bar.Controls
                      Where Control.Caption.TrimStart("√"c, " "c) = Caption Select Control
        CType(Buttons.Single(), CommandBarButton).Execute()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CType(Addin, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
    End Sub
End Class

Friend Module Dialogs
    ''' <summary>
    ''' Answers the next modal windows (message boxes or dialogs) with Results in turn, as each
    ''' opens: call before the action that shows them. The list gets each window's type name and
    ''' text. Act, if given, works the first window before it is answered.
    ''' </summary>
    Friend Function Answer(Results As DialogResult(), Optional Act As Action(Of Form) = Nothing) As List(Of String)
        Dim Seen As New List(Of String)
        Dim Answered As Integer
        Dim Poll As New Timer With {.Interval = 100}
        AddHandler Poll.Tick,
            Sub()
                Dim Window As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                If Window Is Nothing OrElse Window.DialogResult <> DialogResult.None Then Exit Sub
                Seen.Add(Window.GetType().Name)
                Dim Message = Window.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                If Message IsNot Nothing Then Seen.Add(CStr(Message.GetValue(Window)))
                Seen.AddRange(Window.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                If Answered = 0 Then Act?.Invoke(Window)
                Window.DialogResult = Results(Answered)
                Answered += 1
                If Answered = Results.Length Then Poll.Stop()
            End Sub
        Poll.Start()
        Return Seen
    End Function
End Module
