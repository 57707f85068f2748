' Exposes a COM-creatable root object through which VBA reaches text, clipboard, color, screen,
' directory and file helpers, each built on first use and kept for the life of this object.
' Registration hooks run when the assembly is registered or unregistered for COM. On
' unregistration, the subkeys of HKEY_CLASSES_ROOT are swept for ProgID keys with known prefixes,
' along with their CLSID entries. Public methods and properties catch their own exceptions, pass
' them to _ErrMsg.ErrMsg and run Stop when it returns True, so COM callers see no error and
' functions return a default value.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
''' <summary>
''' AutoDual gives COM a dual class interface, so VBA can bind to the members early or late; the
''' Guid is the CLSID and must stay equal to the string passed in Register.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual),
ComVisible(True),
Guid("AAA00961-AA05-AA92-AAAA-000000000201"),
TypeLibType(TypeLibTypeFlags.FCanCreate Or TypeLibTypeFlags.FOleAutomation)>
Public Class NP
    <ComRegisterFunction>
    Friend Shared Sub Register(ByVal t As Type)
        RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000201")
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration; a failure on one key is reported and the sweep carries on.
    ''' </summary>
    <ComUnregisterFunction>
    Friend Shared Sub UnRegister(ByVal t As Type)
        RegistrationHelper.CleanOfficeProgrammingHelperCLSID()

        Dim IDString As New List(Of String)
        IDString.Add("OfficeProgrammingHelper")

        Dim s As String

        s = "Office'Programming'Helper"
        ' Stripping the apostrophes gives "OfficeProgrammingHelper", which is already in the list
        ' and is skipped; the list ends as that name plus "VBAExtend".
        s = Replace(s, "'", "")
        If Not IDString.Contains(s) Then IDString.Add(s)

        s = "VBA'Ext'end"
        s = Replace(s, "'", "")
        If Not IDString.Contains(s) Then IDString.Add(s)

        Dim RegViews As RegistryView()
        ' On a 64-bit system both registry views are swept.
        If Environment.Is64BitOperatingSystem Then
            RegViews = {RegistryView.Registry32, RegistryView.Registry64}
        Else
            RegViews = {RegistryView.Registry32}
        End If

        For Each RegView In RegViews
            Dim Key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, RegView)

            Dim KeyNameList As String() = Key.GetSubKeyNames
            For Each KeyName As String In KeyNameList
                Dim Flag As Boolean = False
                For Each i In IDString
                    ' Under Option Compare Text the equality is case-insensitive, while
                    ' String.StartsWith is not; "VBAExtend.NP" matches, "VBAExtendX" does not.
                    If KeyName = i OrElse KeyName.StartsWith(i & ".") Then
                        Flag = True
                        Exit For
                    End If
                Next
                If Flag Then
                    Dim ClsidKey = Key.OpenSubKey(KeyName & "\\CLSID")
                    Dim ClsidStr As String = Nothing
                    ' When the CLSID subkey can't be opened, ClsidStr stays Nothing and only the
                    ' ProgID key itself is deleted below.
                    If ClsidKey IsNot Nothing Then
                        ClsidStr = CStr(ClsidKey.GetValue(""))
                        ClsidKey.Close()
                    End If

                    If Not String.IsNullOrEmpty(ClsidStr) Then
                        Try
                            ' The False argument makes a missing key no error, and each deletion
                            ' has its own Try, so one failure leaves the rest of the loop running.
                            Key.DeleteSubKeyTree("CLSID\" & ClsidStr, False)
                            Key.DeleteSubKey("CLSID\" & ClsidStr, False)
                        Catch ex As Exception
                            If _ErrMsg.ErrMsg(ex) Then Stop
                        End Try
                    End If

                    Try
                        Key.DeleteSubKeyTree(KeyName, False)
                        Key.DeleteSubKey(KeyName, False)
                    Catch ex As Exception
                        If _ErrMsg.ErrMsg(ex) Then Stop
                    End Try
                ElseIf KeyName.StartsWith("{" & GuidPrefix) Then
                    Try
                        Key.DeleteSubKeyTree(KeyName, False)
                        Key.DeleteSubKey(KeyName, False)
                    Catch ex As Exception
                        If _ErrMsg.ErrMsg(ex) Then Stop
                    End Try
                End If
            Next

            Key.Close()
        Next
    End Sub

    ''' <summary>
    ''' COM creation through the CLSID needs a public constructor without parameters.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Throws and catches its own ApplicationException, so callers never see it; it only drives the
    ''' error reporter, stopping first when DebugInVisualStudio is True.
    ''' </summary>
    Public Sub RaiseDotNetError()
        Try
            If _ErrMsg.DebugInVisualStudio Then Stop
            Throw New ApplicationException()
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Each helper is built on the first read of its property and then returned on every later read
    ''' of this NP instance.
    ''' </summary>
    Private _Text As VBAText
    Private _Clipboard As VBAClipboard
    Private _Color As VBAColor
    Private _Screen As VBAScreen
    Private _Directory As VBADirectory
    Private _File As VBAFile

    Public ReadOnly Property Text As VBAText
        Get
            ' Nothing is returned only when the helper's constructor throws, after the error is
            ' reported.
            Try
                If _Text Is Nothing Then _Text = New VBAText
                Return _Text
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Clipboard As VBAClipboard
        Get
            Try
                If _Clipboard Is Nothing Then _Clipboard = New VBAClipboard
                Return _Clipboard
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Color As VBAColor
        Get
            Try
                If _Color Is Nothing Then _Color = New VBAColor
                Return _Color
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Screen As VBAScreen
        Get
            Try
                If _Screen Is Nothing Then _Screen = New VBAScreen
                Return _Screen
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Directory As VBADirectory
        Get
            Try
                If _Directory Is Nothing Then _Directory = New VBADirectory
                Return _Directory
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property File As VBAFile
        Get
            Try
                If _File Is Nothing Then _File = New VBAFile
                Return _File
            Catch ex As Exception
                If _ErrMsg.ErrMsg(ex) Then Stop
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub About()
        Try
            MsgBox("This Application is by:" & vbCrLf & "ObbeTro")
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub

    Public Function Version() As String
        Try
            Version = My.Application.Info.Version.ToString
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Version = Nothing
        End Try
    End Function

    Public Sub ErrorMessage(ByVal sMsg As String)
        Try
            _ErrMsg.ErrMsg(sMsg, False, "", False)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
End Class
