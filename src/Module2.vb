' Entry point that registers or unregisters the add-in classes. The command line "Unregister"
' removes several ProgIDs and then the two add-in types; any other command line registers the two
' types. Both paths stop with a message box when the process lacks administrator rights.
Option Compare Text

Module Module2

    Public Sub Main()

        Try
            ' Command() is the whole argument text compared case-insensitively, so "unregister"
            ' matches but "Unregister now" falls through to registration.
            If Command() = "Unregister" Then
                If Not IsRunsAsAdmin() Then
                    MsgBox("Run as admin")
                    Return
                End If

                Dim vHelper As New RegistrationHelper
                vHelper.UnregisterProgID("OfficeProgrammingHelper", True, RegistrationHelper.AnyAddin)
                vHelper.UnregisterProgID("VBAExtend", True, RegistrationHelper.AnyAddin)
                vHelper.UnregisterProgID("NumbersToText", True, New Addin.EAddin() {})
                vHelper.UnregisterProgID("MwtWinDll", True, New Addin.EAddin() {})
                OfficeSharedAddin.UnRegister(GetType(OfficeSharedAddin))
                Addin.VBAIndent.UnRegister(GetType(Addin.VBAIndent))
            Else
                If Not IsRunsAsAdmin() Then
                    MsgBox("Run as admin")
                    Return
                End If

                OfficeSharedAddin.Register(GetType(OfficeSharedAddin))
                Addin.VBAIndent.Register(GetType(Addin.VBAIndent))
            End If

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

End Module
