' Works with registry keys in an explicit 32- or 64-bit view: it creates a subkey in one view, or
' deletes a subkey tree from every view the operating system has. Exceptions go to ErrMsg instead
' of propagating.
Imports Microsoft.Win32

Friend Module MRegistry

    Public Function CreateSubKey(vRegistryHive As RegistryHive, Key As String, vRegistryView As RegistryView) As RegistryKey

        Try
            Dim vRegistryKey As RegistryKey = RegistryKey.OpenBaseKey(vRegistryHive, vRegistryView)
            ' Opens the subkey if it already exists, otherwise creates it, writable.
            Return vRegistryKey.CreateSubKey(Key)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

        ' Reached only after an exception, so callers get Nothing on failure.
        Return Nothing

    End Function

    Public Sub DeleteSubKeyEx(vRegistryHive As RegistryHive, Key As String)

        Try
            Dim vRegistryViews As RegistryView()

            ' A 64-bit system keeps separate 32-bit and 64-bit views, so the key is deleted from
            ' both.
            If Environment.Is64BitOperatingSystem Then
                vRegistryViews = New RegistryView() {
                        RegistryView.Registry32,
                        RegistryView.Registry64
                    }
            Else
                vRegistryViews = New RegistryView() {RegistryView.Registry32}
            End If

            For Each vRegistryView As RegistryView In vRegistryViews
                With RegistryKey.OpenBaseKey(vRegistryHive, vRegistryView)
                    ' False makes a missing key a no-op instead of an exception.
                    .DeleteSubKeyTree(Key, False)
                    .DeleteSubKey(Key, False)
                End With
            Next
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

End Module
