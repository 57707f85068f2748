Imports System.ComponentModel
Friend Class IndentOptions
    ''' <summary>
    ''' Saves My.Settings before the base Closing handlers run, so settings are saved even if the
    ''' close is cancelled.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        My.Settings.Save()
        MyBase.OnClosing(e)
    End Sub

    Private Sub FlowLayoutPanel1_Paint(sender As Object, e As PaintEventArgs) Handles FlowLayoutPanel1.Paint

    End Sub
End Class
