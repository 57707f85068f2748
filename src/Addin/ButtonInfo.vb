Namespace Addin
    ''' <summary>
    ''' One command of the add-in: the button that VBAIndent.AddButton puts on its bar and the
    ''' handler that its click runs.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)>
    Public Class ButtonInfo
        Public ButtonText As String
        Public ToolTip As String
        Public FaceId As Integer
        ''' <summary>
        ''' The bar's name: VBAIndent's AddinMenuName or ToolsBarName.
        ''' </summary>
        Public ContainerName As String
        Public ContainerControls As Microsoft.Office.Core.CommandBarControls
        Public ControlType As Microsoft.Office.Core.MsoControlType = Microsoft.Office.Core.MsoControlType.msoControlButton
        Public ID As Integer
        Public Control As Microsoft.Office.Core.CommandBarControl
        Public Added As Boolean
        Public Action As Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler
    End Class
End Namespace
