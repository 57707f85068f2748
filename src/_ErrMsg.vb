' Central error logging. ErrMsg appends a time-stamped message to a text file in a fixed folder
' and can also show it in a message box. It returns DebugInVisualStudio's result, which callers
' test as "If ErrMsg(ex) Then Stop". The exception overload builds the message from the
' exception's text and stack trace. RunningInVisualStudio compares the host executable's path with
' this assembly's location.
Option Compare Text

Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices

Module _ErrMsg

    ''' <summary>
    ''' Returns False in every case, so ErrMsg never asks its callers to break.
    ''' </summary>
    Public Function DebugInVisualStudio() As Boolean

        Try
            Return False

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    Private Sub BreakIfRunningInVisualStudio()
        If DebugInVisualStudio() Then Stop
    End Sub

    Private Function RunningInVisualStudio() As Boolean

        Try
            ' Without an attached debugger the result is False. A "Debug" command line, in any
            ' case, forces True.
            If Not Diagnostics.Debugger.IsAttached Then Return False
            If Command() = "Debug" Then Return True

            Const MaxPath As Integer = 1024
            Dim buff As New System.Text.StringBuilder(MaxPath)
            ' IntPtr.Zero asks for the path of the process executable. When this assembly is
            ' loaded by another host, the paths differ and the result is True.
            GetModuleFileName(IntPtr.Zero, buff, buff.Capacity)

            Dim AssemblyPath = System.Reflection.Assembly.GetAssembly(GetType(_ErrMsg)).Location.ToLower

            Dim HostPath = buff.ToString.ToLower

            Return AssemblyPath <> HostPath

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function


    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function GetModuleFileName(<[In]> ByVal hModule As IntPtr,
            <Out> ByVal lpFilename As StringBuilder, <[In]> <MarshalAs(UnmanagedType.U4)> ByVal nSize As Integer) As Integer
    End Function


    Public Function ErrMsg(sMsg As String,
        Optional bShow As Boolean = False,
        Optional LogFileName As String = "",
        Optional NeverReapetLog As Boolean = False) As Boolean

        ' Static locals keep their values between calls: oTexts holds messages already logged with
        ' NeverReapetLog, and FileName holds the log file used last.
        Static oTexts As New List(Of String)
        Static FileName As String

        Try
            If LogFileName Is Nothing Then LogFileName = ""
            LogFileName = LogFileName.Trim

            If NeverReapetLog Then
                ' A repeated message is skipped entirely, neither written nor shown.
                If oTexts.Contains(sMsg) Then Return DebugInVisualStudio()
                oTexts.Add(sMsg)
            End If

            Dim sFileName = ""
            Dim FileNumber = FreeFile()

            If Not IO.Directory.Exists("C:\Temp") Then
                MkDir("C:\Temp")
            End If
            If LogFileName <> "" Then
                sFileName = "C:\Temp\" + LogFileName + ".txt"
            Else
                sFileName = "C:\Temp\Errors.txt"
            End If

            If String.IsNullOrEmpty(FileName) Then FileName = sFileName
            ' When the target file changes, the previous file is first deleted if it exceeds
            ' 102400 bytes (100 KB). It then gets a date header, and FileName switches to the new
            ' target.
            If FileName <> sFileName Then
                If IO.File.Exists(FileName) AndAlso FileLen(FileName) > 102400 Then
                    Kill(FileName)
                End If

                FileOpen(FileNumber, FileName, OpenMode.Append)
                Print(FileNumber, Environment.NewLine + Environment.NewLine + "Date: " + Now.ToString("yyyy/MM/dd HH:mm:ss") + Environment.NewLine)
                FileClose(FileNumber)
                FileName = sFileName
            End If

            ' The file is opened in append mode and closed within each call, so no handle stays
            ' open between calls.
            FileNumber = FreeFile()
            FileOpen(FileNumber, FileName, OpenMode.Append)
            Print(FileNumber, Environment.NewLine + Environment.NewLine + "Date: " + Now.ToString("yyyy/MM/dd HH:mm:ss") + Environment.NewLine)
            Print(FileNumber, sMsg)
            FileClose(FileNumber)

            If bShow Then MsgBox(sMsg)


        Catch ex As Exception
            ' Failures while logging are swallowed, so ErrMsg does not throw to its caller.
            If DebugInVisualStudio() Then Stop

        End Try

        Return DebugInVisualStudio()

    End Function

    Public Function ErrMsg(ex As Exception) As Boolean

        ' A null exception logs nothing and returns False.
        If ex Is Nothing Then Return False
        Return ErrMsg(ex.Message + Environment.NewLine +
                      ex.StackTrace + Environment.NewLine)

    End Function

End Module
