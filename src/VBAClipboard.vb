' Wraps the Windows Forms clipboard for COM callers with plain get, set and clear, plus two
' conversions that re-read the current text through a different encoding and write it back. Each
' method reports its own exceptions, so VBA sees no error.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Security.Permissions
''' <summary>
''' Callers must hold unmanaged-code permission under code access security.
''' </summary>
<System.Security.SecuritySafeCritical>
<ClassInterface(ClassInterfaceType.AutoDual),
 ComVisible(True),
 Guid("AAA00961-AA05-AA92-AAAA-000000000202")>
<SecurityPermissionAttribute(SecurityAction.Demand, Flags:=SecurityPermissionFlag.UnmanagedCode)>
Public Class VBAClipboard
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000202")
    End Sub

    Public Sub Ascii2Unicode()
        Try
            Dim Str As String = System.Windows.Forms.Clipboard.GetText(System.Windows.Forms.TextDataFormat.Text)
            ' Without text on the clipboard there is nothing to convert, and what it holds stays.
            If String.IsNullOrEmpty(Str) Then Exit Sub
            ' The ASCII bytes are read as UTF-16, so each pair of characters becomes one: "AB"
            ' gives the bytes 41 42 and the single character U+4241; non-ASCII characters first
            ' become "?".
            Dim result As String = System.Text.Encoding.Unicode.GetString(System.Text.Encoding.ASCII.GetBytes(Str))
            System.Windows.Forms.Clipboard.Clear()
            System.Windows.Forms.Clipboard.SetText(result, System.Windows.Forms.TextDataFormat.UnicodeText)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Unicode2Ascii()
        Try
            Dim Str As String = My.Computer.Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText)
            If String.IsNullOrEmpty(Str) Then Exit Sub
            ' Each character becomes two UTF-16 bytes read back as ASCII, so "A" gives "A"
            ' followed by a null character.
            Dim result As String = System.Text.Encoding.ASCII.GetString(System.Text.Encoding.Unicode.GetBytes(Str))
            System.Windows.Forms.Clipboard.Clear()
            System.Windows.Forms.Clipboard.SetText(result, System.Windows.Forms.TextDataFormat.Text)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Clear()
        Try
            My.Computer.Clipboard.Clear()
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function GetText(Optional ByVal TextDataFormat As EFormat = EFormat.Text) As String
        Try
            ' CType maps enums by number, so each EFormat value passes through as the
            ' TextDataFormat with the same numeric value.
            Return System.Windows.Forms.Clipboard.GetText(CType(TextDataFormat, System.Windows.Forms.TextDataFormat))
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Public Sub SetText(ByVal sText As String, Optional ByVal TextDataFormat As EFormat = EFormat.Text)
        Try
            System.Windows.Forms.Clipboard.SetText(sText, CType(TextDataFormat, System.Windows.Forms.TextDataFormat))
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub New()

    End Sub
End Class
