''' <summary>
''' The program's title, version and description.
''' </summary>
<Global.System.Runtime.InteropServices.ComVisible(False)>
Friend Class AboutForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "About " & GetAssemblyTitle()
        ' UseMnemonic is off so an ampersand in the title or description shows as written, not as
        ' an access-key underline.
        Me.Controls.Add(New Label With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12),
            .UseMnemonic = False,
            .Text = GetAssemblyTitle() & vbCrLf & "Version " & My.Application.Info.Version.ToString & vbCrLf & vbCrLf & GetAssemblyDescription()})
        Me.ClientSize = New Size(360, 140)
        ' A fixed dialog border without maximize or minimize boxes keeps the 360 by 140 client
        ' size.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
    End Sub
End Class
