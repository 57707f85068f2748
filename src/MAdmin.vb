' Handles elevation. IsRunsAsAdmin checks administrator rights once and caches the answer.
' RunAsAdmin launches a program through the shell "runas" verb, passing "runas" as its argument.
' RunMeAsAdmin relaunches the entry assembly that way unless that argument is already present, so
' an elevated copy does not relaunch itself. RegistrationMethod holds the chosen registration
' mode, CommandLine by default.
Imports System.Diagnostics
Imports System.Security.Principal

Module MAdmin

    ''' <summary>
    ''' Restart current assembly with admin privileges
    ''' </summary>
    Public Function RunMeAsAdmin() As Boolean

        Try
            Dim args As String() = Environment.GetCommandLineArgs()

            For li As Integer = 0 To args.Length - 1
                ' String.Equals is ordinal, so only the exact lower-case "runas" stops the
                ' relaunch.
                If args(li).Equals("runas") Then
                    Return False
                End If
            Next

            Return RunAsAdmin(System.Reflection.Assembly.GetEntryAssembly.Location, False)

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Nothing until the first role check; after that the cached answer is reused for the rest of
    ''' the process.
    ''' </summary>
    Private gIsAdmin? As Boolean
    ''' <summary>
    ''' Test if user is admin
    ''' </summary>
    Public Function IsRunsAsAdmin() As Boolean

        Try
            ' The /NoAdmin switch is case-sensitive here and forces False even when a cached True
            ' exists.
            If Command.Contains("/NoAdmin") Then Return False
            If gIsAdmin.HasValue Then Return gIsAdmin.Value
            ' Win32Windows platforms are treated as admin without a role check.
            If Environment.OSVersion.Platform = PlatformID.Win32Windows Then
                gIsAdmin = True
                Return True
            End If
            Dim Identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim Principal As WindowsPrincipal = New WindowsPrincipal(Identity)
            If Principal.IsInRole(WindowsBuiltInRole.Administrator) Then
                gIsAdmin = True
                Return True
            Else
                gIsAdmin = False
                Return False
            End If

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Start program, as an administrator
    ''' </summary>
    ''' <param name="sPath">File</param>
    ''' <param name="Wait">Set true to wait the end of run</param>
    Public Function RunAsAdmin(ByVal sPath As String,
                        Optional ByVal Wait As Boolean = False) As Boolean
        Try
            'This will run as administrator
            Dim processInfo As New ProcessStartInfo()
            processInfo.UseShellExecute = True
            processInfo.WorkingDirectory = Environment.CurrentDirectory
            processInfo.FileName = sPath
            ' With UseShellExecute set, the runas verb asks the shell for elevation. If the user
            ' declines, Start throws, and the catch logs it and returns False.
            processInfo.Verb = "runas"
            processInfo.Arguments = "runas"
            Dim p As New Process()
            p.EnableRaisingEvents = True
            p.StartInfo = processInfo
            p.Start()
            ' Without Wait, True only means the process started.
            If Wait Then p.WaitForExit()
            Return True

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try

    End Function

    Public RegistrationMethod As eRegistrationMethod = eRegistrationMethod.CommandLine

    Friend Enum eRegistrationMethod
        CommandLine
        RegistrationHelper
        RegistrationServices
    End Enum

End Module
