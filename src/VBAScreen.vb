' Reports screen measures to COM callers: the fixed value from CM, twips per pixel from the
' desktop DPI, and the size of the working area. Failures are reported and give 0.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
<ClassInterface(ClassInterfaceType.AutoDual),
ComVisible(True),
Guid("AAA00961-AA05-AA92-AAAA-000000000207")>
Public Class VBAScreen
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000207")
    End Sub

    Public Sub New()

    End Sub


    'http://office.microsoft.com/en-001/excel-help/HA010547368.aspx

    Public Function CM() As Integer
        Try
            Return 567  '24inch display
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function TwipsPerPixelX() As Single
        Try
            ' 1440 twips per inch over the display's pixels per inch: 15 at 96 DPI.
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440 / g.DpiX
            End Using
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function TwipsPerPixelY() As Single
        Try
            ' Same as TwipsPerPixelX on the vertical axis; the Graphics for window handle zero is
            ' the desktop's, and Using disposes it once the value is read.
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440 / g.DpiY
            End Using
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Public Function Width() As Integer
        Try
            ' WorkingArea of the primary screen is in pixels and leaves out the taskbar and docked
            ' toolbars; a 1920 by 1080 screen with a 40-pixel taskbar at the bottom gives a Width
            ' of 1920.
            Return My.Computer.Screen.WorkingArea.Width
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function
    Public Function Height() As Integer
        Try
            ' In the same case, Height gives 1040.
            Return My.Computer.Screen.WorkingArea.Height
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function
End Class
