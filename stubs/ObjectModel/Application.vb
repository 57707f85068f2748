' Stand-in for an Office application (Word, Excel, Access, Outlook, ...) as OfficeSharedAddin calls
' it late bound: its name, its VBA editor and the two ways it is asked to open the editor. It keeps
' what it was asked to do.
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop

Public Class OfficeApplication
    Public ReadOnly Property Name As String
    Public ReadOnly Property VBE As New VBE
    Public ReadOnly Property Asked As New List(Of String)

    Public Sub New(Name As String)
        Me.Name = Name
    End Sub

    Public Sub RunCommand(Command As Integer)
        Asked.Add("RunCommand " & Command)
    End Sub

    Public WriteOnly Property ShowVisualBasicEditor As Boolean
        Set(value As Boolean)
            Asked.Add("ShowVisualBasicEditor = " & value)
        End Set
    End Property
End Class

''' <summary>
''' The ribbon control that Office hands to a button's onAction callback.
''' </summary>
Public Class RibbonControl
    Implements IRibbonControl

    Public ReadOnly Property Id As String Implements IRibbonControl.Id

    Public Sub New(Id As String)
        Me.Id = Id
    End Sub
End Class
