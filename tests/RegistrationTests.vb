Imports OfficeProgrammingHelper

Public Class RegistrationTests

    ''' <summary>
    ''' The VBE add-in key the program writes for the current user; the Excel one sits under the
    ''' 16.0 version key that the first test creates.
    ''' </summary>
    Private Const VBEAddin As String = "Software\Microsoft\VBA\VBE\6.0\Addins\OfficeProgrammingHelper.Addin.VBAIndent"
    Private Const ExcelAddin As String = "Software\Microsoft\Office\16.0\Excel\Addins\OfficeProgrammingHelper.OfficeSharedAddin"

    ''' <summary>
    ''' Runs the program as its users start it.
    ''' </summary>
    Private Function Run(Arguments As String) As Process
        ' Starts the assembly itself under mono without the shell, so the returned Process is the
        ' program and can be waited on or killed.
        Return Process.Start(New ProcessStartInfo("mono", $"""{GetType(NP).Assembly.Location}"" {Arguments}") With {.UseShellExecute = False})
    End Function

    Private Function Exists(Root As RegistryKey, Key As String) As Boolean
        ' OpenSubKey gives Nothing for a missing key, and Using disposes the handle whether or not
        ' it was found.
        Using Found As RegistryKey = Root.OpenSubKey(Key)
            Return Found IsNot Nothing
        End Using
    End Function

    Private Sub Create(Root As RegistryKey, Key As String, Optional Value As String = Nothing)
        ' CreateSubKey opens the key if it exists or makes it with any missing parents. Value goes
        ' into the key's unnamed default value.
        Using Created As RegistryKey = Root.CreateSubKey(Key)
            If Value IsNot Nothing Then Created.SetValue("", Value)
        End Using
    End Sub

    <Fact>
    Public Sub RegisterWritesTheAddinKeysAndUnregisterRemovesThemWithTheOlderProgIDs()
        ' The 16.0 key must exist beforehand for the Excel key to be expected beneath it; Finally
        ' removes it again.
        Create(Registry.CurrentUser, "Software\Microsoft\Office\16.0")
        ' Older ProgIDs are set up: VBAExtend.Connect with a CLSID pointing at a class key, plus
        ' VBE and Word add-in entries. Unregister must remove all of them, while VBAExtender,
        ' which only shares their start, must survive.
        Create(Registry.ClassesRoot, "VBAExtend.Connect\CLSID", "{11111111-2222-3333-4444-555555555555}")
        Create(Registry.ClassesRoot, "CLSID\{11111111-2222-3333-4444-555555555555}\InprocServer32")
        Create(Registry.ClassesRoot, "VBAExtender")
        Create(Registry.CurrentUser, "Software\Microsoft\VBA\VBE\6.0\Addins\VBAExtend.Connect")
        Create(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\OfficeProgrammingHelper.Connect")
        Try
            ' No arguments means register, and WaitForExit ensures the keys are written before
            ' they are read.
            Run("").WaitForExit()
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(VBEAddin)
                Assert.Equal(3, Key.GetValue("LoadBehavior"))
                Assert.Equal(MAssembly.AssemblyTitle, Key.GetValue("FriendlyName"))
                Assert.Equal(MAssembly.AssemblyDescription, Key.GetValue("Description"))
            End Using
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(ExcelAddin)
                Assert.Equal(3, Key.GetValue("LoadBehavior"))
                Assert.Equal(OfficeSharedAddin.DisplayName, Key.GetValue("FriendlyName"))
            End Using
            ' Access is expected to get the shared add-in key and Publisher not.
            Assert.True(Exists(Registry.CurrentUser, "Software\Microsoft\Office\Access\Addins\OfficeProgrammingHelper.OfficeSharedAddin"))
            Assert.False(Exists(Registry.CurrentUser, "Software\Microsoft\Office\Publisher\Addins\OfficeProgrammingHelper.OfficeSharedAddin"))

            Run("Unregister").WaitForExit()
            Assert.False(Exists(Registry.CurrentUser, VBEAddin))
            Assert.False(Exists(Registry.CurrentUser, ExcelAddin))
            Assert.False(Exists(Registry.ClassesRoot, "VBAExtend.Connect"))
            Assert.False(Exists(Registry.ClassesRoot, "CLSID\{11111111-2222-3333-4444-555555555555}"))
            Assert.False(Exists(Registry.CurrentUser, "Software\Microsoft\VBA\VBE\6.0\Addins\VBAExtend.Connect"))
            Assert.False(Exists(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\OfficeProgrammingHelper.Connect"))
            ' VBAExtender starts with VBAExtend, so this check shows that unregistering does not
            ' remove keys by prefix.
            Assert.True(Exists(Registry.ClassesRoot, "VBAExtender"))
        Finally
            ' False skips keys that are already gone. Unregister may have removed some of them,
            ' and an assert failure may have left others.
            Registry.ClassesRoot.DeleteSubKeyTree("VBAExtender", False)
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0", False)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutAdministratorRightsTheProgramOnlySaysRunAsAdmin()
        ' Removed first so that the check below sees only what this run writes; False ignores a
        ' missing key.
        Registry.CurrentUser.DeleteSubKeyTree(VBEAddin, False)
        Dim Program As Process = Run("/NoAdmin")
        Try
            ' The program is expected still to be running after three seconds and to have written
            ' nothing. Kill in Finally ends it either way.
            Assert.False(Program.WaitForExit(3000))
            Assert.False(Exists(Registry.CurrentUser, VBEAddin))
        Finally
            Program.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DeleteOldVersionKeysDeletesOnlyAnotherGuidsKeyForTheSameProgId()
        ' Three class keys: the library's ProgId under another GUID, the same ProgId under the
        ' GUID passed in, and a different ProgId.
        Dim Old As String = "CLSID\{99999999-2222-3333-4444-555555555555}"
        Dim Own As String = "CLSID\{AAA00961-AA05-AA92-AAAA-000000000208}"
        Dim Other As String = "CLSID\{88888888-2222-3333-4444-555555555555}"
        Create(Registry.ClassesRoot, Old & "\ProgId", "OfficeProgrammingHelper.VBASQL")
        Create(Registry.ClassesRoot, Own & "\ProgId", "OfficeProgrammingHelper.VBASQL")
        Create(Registry.ClassesRoot, Other & "\ProgId", "Other.VBASQL")
        Try
            ' The GUID is passed without braces; only Old should go. Finally removes the two keys
            ' that are meant to survive.
            RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000208")
            Assert.False(Exists(Registry.ClassesRoot, Old))
            Assert.True(Exists(Registry.ClassesRoot, Own))
            Assert.True(Exists(Registry.ClassesRoot, Other))
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree(Own, False)
            Registry.ClassesRoot.DeleteSubKeyTree(Other, False)
        End Try
    End Sub

    <Fact>
    Public Sub CleanOfficeProgrammingHelperCLSIDDeletesOnlyTheLibrarysGuidSeries()
        ' The two GUIDs differ only in their last group, and only Series should be deleted.
        Dim Series As String = "CLSID\{AAA00961-AA05-AA92-AAAA-000000000299}"
        Dim Other As String = "CLSID\{AAA00961-AA05-AA92-AAAA-000000001299}"
        ' Series gets a subkey, so deleting it must remove a whole tree.
        Create(Registry.ClassesRoot, Series & "\InprocServer32")
        Create(Registry.ClassesRoot, Other)
        Try
            RegistrationHelper.CleanOfficeProgrammingHelperCLSID()
            Assert.False(Exists(Registry.ClassesRoot, Series))
            Assert.True(Exists(Registry.ClassesRoot, Other))
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree(Other, False)
        End Try
    End Sub

    <Fact>
    Public Sub UnregisterProgIDTakesDottedNamesOnlyWhenAskedAndOnlyTheListedHosts()
        Create(Registry.ClassesRoot, "NumbersToText")
        Create(Registry.ClassesRoot, "NumbersToText.Convert")
        Create(Registry.CurrentUser, "Software\Microsoft\Office\Excel\Addins\NumbersToText")
        Create(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\NumbersToText")
        Try
            ' With False, the dotted NumbersToText.Convert is kept, and only the Excel add-in
            ' entry of the listed hosts is removed, leaving Word's.
            Call New RegistrationHelper().UnregisterProgID("NumbersToText", False, {Addin.EAddin.Excel})
            Assert.False(Exists(Registry.ClassesRoot, "NumbersToText"))
            Assert.True(Exists(Registry.ClassesRoot, "NumbersToText.Convert"))
            Assert.False(Exists(Registry.CurrentUser, "Software\Microsoft\Office\Excel\Addins\NumbersToText"))
            Assert.True(Exists(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\NumbersToText"))
            ' True with an empty host list removes the dotted ProgID as well.
            Call New RegistrationHelper().UnregisterProgID("NumbersToText", True, {})
            Assert.False(Exists(Registry.ClassesRoot, "NumbersToText.Convert"))
        Finally
            ' Word's entry was never listed, so it is still there and the test removes it here.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\Word\Addins\NumbersToText", False)
        End Try
    End Sub
End Class
