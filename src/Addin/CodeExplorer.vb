Imports System.Runtime.InteropServices

Namespace Addin
  ''' <summary>
  ''' The Code Explorer tool window's control: the active project's modules and their procedures,
  ''' refreshed every Settings.CodeExplorerInterval ms.
  ''' </summary>
  <ComVisible(True)>
  <ClassInterface(ClassInterfaceType.AutoDual)>
  <Guid(CodeExplorer.Guid)>
  Public Class CodeExplorer
    Inherits UserControl

    ''' <summary>
    ''' Register passes this CLSID to DeleteOldVersionKeys, which removes keys that other CLSIDs
    ''' left for the same ProgId and keeps this one.
    ''' </summary>
    Friend Const Guid As String = "AAA00961-AA05-AA92-AAAA-000000000104"

    Private VBEApplication As Microsoft.Vbe.Interop.VBE
    Friend ReadOnly Tree As New TreeView With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The timer stays off until Initialize enables it, so no tick reads VBEApplication while it is
    ''' still Nothing.
    ''' </summary>
    Private WithEvents RefreshTimer As New System.Windows.Forms.Timer With {.Interval = My.Settings.CodeExplorerInterval}

    <ComRegisterFunction()>
    Friend Shared Sub Register(ByVal t As Type)
      RegistrationHelper.DeleteOldVersionKeys(Guid)
    End Sub

    Public Sub New()
      Controls.Add(Tree)
    End Sub

    Public Sub Initialize(ByVal VBE As Microsoft.Vbe.Interop.VBE, ByVal AddIn As Microsoft.Vbe.Interop.AddIn, ByVal Window As Microsoft.Vbe.Interop.Window)
      VBEApplication = VBE
      FillTree()
      RefreshTimer.Enabled = True
    End Sub

    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
      FillTree()
    End Sub

    Private Sub FillTree()
      Try
        Tree.BeginUpdate()
        ' Each fill rebuilds the tree from scratch, so a module the user collapsed is expanded
        ' again by ExpandAll.
        Tree.Nodes.Clear()
        For Each Component As Microsoft.Vbe.Interop.VBComponent In VBEApplication.ActiveVBProject.VBComponents
          Dim ModuleNode As TreeNode = Tree.Nodes.Add(Component.Name)
          For Each ProcName As String In New CModule(Component.CodeModule).GetProcNames()
            ModuleNode.Nodes.Add(ProcName)
          Next
        Next
        Tree.ExpandAll()
      Catch ex As Exception
        If ErrMsg(ex) Then Stop
      Finally
        ' EndUpdate sits in Finally so the tree repaints even when reading a component throws
        ' partway; the nodes added before the error stay.
        Tree.EndUpdate()
      End Try
    End Sub
  End Class
End Namespace
