' Declares the COM-visible VBAText, VBADirectory and VBAFile classes that NP hands out, each with
' a registration hook passing its own CLSID. VBADirectory and VBAFile wrap System.IO calls with
' existence checks, so a missing source makes Delete or Move do nothing instead of failing.
' VBAFile's private Copy uses VBADirectory to build the target folder, and its private Move uses
' Delete to clear the target. Errors go to _ErrMsg.ErrMsg and give a default result, except in
' ReadAllText, which returns an error text. Option Compare Text makes the Like tests in the URL
' conversion case-insensitive.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.ComponentModel

<ClassInterface(ClassInterfaceType.AutoDual),
 ComVisible(True),
 Guid("AAA00961-AA05-AA92-AAAA-000000000204")>
Public Class VBAText
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000204")
    End Sub
End Class

<ClassInterface(ClassInterfaceType.AutoDual),
 ComVisible(True),
 Description("System.IO.Directory for VBA"),
 Guid("AAA00961-AA05-AA92-AAAA-000000000205")>
Public Class VBADirectory
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000205")
    End Sub

    Public Sub Delete(ByVal sPath As String)
        Try
            ' Deletes recursively, contents included; a path that doesn't exist is no error.
            If System.IO.Directory.Exists(sPath) Then System.IO.Directory.Delete(sPath, True)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function Exists(ByVal sPath As String) As Boolean
        Try
            Exists = System.IO.Directory.Exists(sPath)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Exists = False
        End Try
    End Function

    Public Sub CreateDirectory(ByVal sNewPath As String)
        Try
            If System.IO.Directory.Exists(sNewPath) Then Exit Sub

            Dim s() As String = Split(sNewPath, "\")
            Dim tPath As String
            Dim i As Integer, j As Integer
            For i = 0 To UBound(s)
                tPath = ""
                For j = 0 To i
                    If tPath <> "" Then tPath &= "\"
                    tPath &= s(j)
                Next

                If Not System.IO.Directory.Exists(tPath) Then
                    System.IO.Directory.CreateDirectory(sNewPath)
                End If
            Next
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub Move(ByVal sPath As String, ByVal sNewPath As String)
        Try
            If System.IO.Directory.Exists(sPath) Then
                ' Directory.Move fails when sNewPath already exists, and that error is reported,
                ' not raised.
                System.IO.Directory.Move(sPath, sNewPath)
            End If
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub New()

    End Sub
End Class

<ClassInterface(ClassInterfaceType.AutoDual),
 ComVisible(True),
 Description("System.IO.File for VBA"),
 Guid("AAA00961-AA05-AA92-AAAA-000000000206")>
Public Class VBAFile
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000206")
    End Sub

    Friend Shared Function _GetLocalPathFromUrl(ByVal Url As String) As String
        Try
            If String.IsNullOrEmpty(Url) Then Return ""

            If Not Url.ToLower.StartsWith("file:/") Then Return Url

            ' Escapes such as %20 are decoded.
            If Url Like "file://localhost/*" Then
                Return Uri.UnescapeDataString(Url.Substring("file://localhost/".Length).TrimStart("/"c).Replace("/", "\"))
            End If
            ' A host name after two slashes, as in "file://server/share", names a network share.
            If Url.Substring("file:".Length) Like "//[!/][!:]*" Then Return Uri.UnescapeDataString("\\" & Url.Substring("file://".Length).Replace("/", "\"))

            Return Uri.UnescapeDataString(Url.Substring("file:".Length).TrimStart("/"c).Replace("/", "\"))
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The worker is Friend and Shared, which keeps it off the COM interface; this instance method
    ''' is what VBA calls.
    ''' </summary>
    Public Function GetLocalPathFromUrl(ByVal Url As String) As String
        Try
            Return _GetLocalPathFromUrl(Url)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Private Sub Copy(ByVal OldFileFullName As String, ByVal NewFileFullName As String)
        Try
            If Not System.IO.File.Exists(OldFileFullName) Then Exit Sub

            ' The target folder is made first because File.Copy fails when it is missing; an
            ' existing target file is overwritten.
            Dim DIR As New VBADirectory
            'create directory if not exist
            DIR.CreateDirectory(System.IO.Path.GetDirectoryName(NewFileFullName))

            System.IO.File.Copy(OldFileFullName, NewFileFullName, True)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Private Sub Delete(ByVal sPath As String)
        Try
            If System.IO.File.Exists(sPath) Then System.IO.File.Delete(sPath)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function ReadAllText(ByVal sPath As String) As String
        Try
            Return System.IO.File.ReadAllText(sPath)
        Catch ex As Exception
            ' Failures come back as text starting with "{Error}" instead of going to the reporter,
            ' so callers test for that prefix.
            Return "{Error}" & vbCrLf & "Method Fail: File.ReadAllText(" & sPath & ")" & vbCrLf & "Exception: " & ex.Message
        End Try
    End Function

    Public Function Exists(ByVal sPath As String) As Boolean
        Try
            ' True for either a file or a folder at the path; Or evaluates both checks.
            Return System.IO.File.Exists(sPath) Or System.IO.Directory.Exists(sPath)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    Private Sub Create(ByVal sNewPath As String)
        Try
            ' File.Create returns an open stream and empties any existing file; closing the stream
            ' at once releases the handle.
            System.IO.File.Create(sNewPath).Close()
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Private Sub Move(ByVal sPath As String, ByVal sNewPath As String)
        Try
            If System.IO.File.Exists(sPath) Then
                ' File.Move fails when the target exists, so any file there is deleted first.
                Delete(sNewPath)
                System.IO.File.Move(sPath, sNewPath)
            End If
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''''<summary>
    ''''  call windows's FileProtocolHandler to open files
    ''''  </summary>
    ''''<param name="PathName">
    '''' The file to run. Can contain a complete path or relative path.
    ''''  </param>
    Public Sub Shell(ByVal PathName As String)
        Try
            ' rundll32 runs the FileProtocolHandler entry of url.dll, which opens the path with
            ' its associated program in a maximized, focused window; the process ID that Shell
            ' returns is dropped.
            Interaction.Shell("rundll32.exe url.dll,FileProtocolHandler " & PathName, AppWinStyle.MaximizedFocus)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''''<summary>
    ''''  call windows's FileProtocolHandler to open files
    ''''  </summary>
    ''''<param name="PathName">
    '''' The file to run. Can contain a complete path or relative path.
    ''''  </param>
    Public Shared Sub _Shell(ByVal PathName As String)
        Try
            ' Shared copy of Shell, callable from .NET code without an instance and absent from
            ' the COM interface.
            Interaction.Shell("rundll32.exe url.dll,FileProtocolHandler " & PathName, AppWinStyle.MaximizedFocus)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Sub New()

    End Sub
End Class
