' Stand-in for Office's object model (Microsoft.Office.Core): the command bars that the VBA editor
' shows and the ribbon interfaces, with only the members that the project's add-ins call.
Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Class CommandBars
        Implements IEnumerable

        Private ReadOnly Bars As New List(Of CommandBar)

        ''' <summary>
        ''' A bar by its name; an unknown name throws, as in Office.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                Return Bars.First(Function(Bar) Bar.Name = CStr(Index))
            End Get
        End Property

        Public Function Add(Name As String) As CommandBar
            Dim Bar As New CommandBar(Name)
            Bars.Add(Bar)
            Return Bar
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Bars.GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Public ReadOnly Property Name As String
        Public ReadOnly Property Controls As New CommandBarControls

        Friend Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    Public Class CommandBarControls
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of CommandBarControl)
        Private Shared LastId As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>
        ''' 1-based, as in Office.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                Return Items(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Adds a custom control at the end of the bar: a button for msoControlButton. Every
        ''' control gets its own Id.
        ''' </summary>
        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing,
                            Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            Dim Control As CommandBarControl
            If Type IsNot Nothing AndAlso CInt(Type) = MsoControlType.msoControlButton Then
                Control = New CommandBarButton
            Else
                Control = New CommandBarControl
            End If
            Return Insert(Control)
        End Function

        ''' <summary>
        ''' One of the host's own controls, which the add-ins must leave alone.
        ''' </summary>
        Friend Function AddBuiltIn(Caption As String) As CommandBarControl
            Dim Control As CommandBarControl = Insert(New CommandBarButton)
            Control.BuiltIn = True
            Control.Caption = Caption
            Return Control
        End Function

        Private Function Insert(Control As CommandBarControl) As CommandBarControl
            LastId += 1
            Control.Id = LastId
            Control.Parent = Me
            Items.Add(Control)
            Return Control
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' A copy, so a control deleted while walking the bar does not break the walk.
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class CommandBarControl
        Friend Parent As CommandBarControls
        Private TagText As String

        Public Property BuiltIn As Boolean
        Public Property Id As Integer
        Public Property Caption As String = ""
        Public Property Enabled As Boolean
        Public Property Visible As Boolean
        Public Property TooltipText As String = ""
        Public Property DescriptionText As String = ""

        ''' <summary>
        ''' The control's default member: a text the add-in keeps on it.
        ''' </summary>
        Default Public Property Tag(Index As Object) As String
            Get
                Return TagText
            End Get
            Set(value As String)
                TagText = value
            End Set
        End Property

        Public Sub Delete()
            Parent?.Items.Remove(Me)
            Parent = Nothing
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Property FaceId As Integer

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler

        ''' <summary>
        ''' The host's click on the button.
        ''' </summary>
        Public Sub Execute()
            Dim CancelDefault As Boolean
            RaiseEvent Click(Me, CancelDefault)
        End Sub
    End Class

End Namespace
