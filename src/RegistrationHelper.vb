Option Compare Text

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports OfficeProgrammingHelper.Addin

''' <summary>
''' Registry work shared by the COM classes' registration functions and by Module2's unregister
''' path.
''' </summary>
Friend Class RegistrationHelper

    Public Shared ReadOnly OfficeAddinsNoOutlook As EAddin() = {EAddin.Access, EAddin.Excel, EAddin.Word, EAddin.FrontPage, EAddin.InfoPath,
        EAddin.MSProject, EAddin.OneNote, EAddin.PowerPoint, EAddin.Publisher, EAddin.Visio}
    Public Shared ReadOnly OfficeAddins As EAddin() = OfficeAddinsNoOutlook.Concat({EAddin.Outlook}).ToArray()
    Public Shared ReadOnly AnyAddin As EAddin() = OfficeAddins.Concat({EAddin.VBAx86, EAddin.VBAx64, EAddin.VB6}).ToArray()
    Public Shared ReadOnly CustomTools As EAddin() = {EAddin.VisualBasicCustomTool, EAddin.CSharpCustomTool}

    Public Shared ReadOnly _RegistrationServices As New RegistrationServices

    ''' <summary>
    ''' The folder of this assembly, where the files that ship beside the program are.
    ''' </summary>
    Public Shared ReadOnly ReleaseStartupPath As String = IO.Path.GetDirectoryName(GetType(RegistrationHelper).Assembly.Location)

    ''' <summary>
    ''' Both registry views on a 64-bit system, as the Register methods write.
    ''' </summary>
    Private Shared Function RegistryViews() As RegistryView()
        If Environment.Is64BitOperatingSystem Then Return {RegistryView.Registry32, RegistryView.Registry64}
        Return {RegistryView.Registry32}
    End Function

    ''' <summary>
    ''' The Office version keys, such as "16.0", under the current user's Software\Microsoft\Office.
    ''' </summary>
    Public Shared Function GetOfficeVersionsKeys() As String()
        Try
            Using OfficeKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office")
                If OfficeKey Is Nothing Then Return {}
                Return OfficeKey.GetSubKeyNames().Where(Function(Name) Text.RegularExpressions.Regex.IsMatch(Name, "^\d+\.\d+$")).ToArray()
            End Using
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Deletes the CLSID keys that an earlier version registered for the same ProgId as the class
    ''' whose CLSID is Guid, under another Guid. The class's own CLSID key stays.
    ''' </summary>
    Public Shared Sub DeleteOldVersionKeys(ByVal Guid As String)
        Try
            Dim vGuid As New Guid(Guid)
            Dim vType As Type = GetType(RegistrationHelper).Assembly.GetTypes().FirstOrDefault(Function(t) t.GUID = vGuid)
            If vType Is Nothing Then Exit Sub
            Dim ProgId As String = vType.GetProgId
            If String.IsNullOrEmpty(ProgId) Then Exit Sub
            Dim OwnKey As String = vGuid.ToString("B")
            DeleteClsidKeys(Function(ClsidKey, KeyName)
                                If KeyName = OwnKey Then Return False
                                Using ProgIdKey As RegistryKey = ClsidKey.OpenSubKey(KeyName & "\ProgId")
                                    Return ProgIdKey IsNot Nothing AndAlso CStr(ProgIdKey.GetValue("")) = ProgId
                                End Using
                            End Function)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the CLSID keys of this library's Guid series (MAssembly.GuidPrefix).
    ''' </summary>
    Public Shared Sub CleanOfficeProgrammingHelperCLSID()
        Try
            DeleteClsidKeys(Function(ClsidKey, KeyName) KeyName.StartsWith("{" & GuidPrefix, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Deletes, in every registry view, the keys under HKEY_CLASSES_ROOT\CLSID that Doomed picks by
    ''' the CLSID key and the subkey's name.
    ''' </summary>
    Private Shared Sub DeleteClsidKeys(Doomed As Func(Of RegistryKey, String, Boolean))
        For Each vRegistryView As RegistryView In RegistryViews()
            Using ClsidKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, vRegistryView).OpenSubKey("CLSID")
                If ClsidKey Is Nothing Then Continue For
                For Each KeyName As String In ClsidKey.GetSubKeyNames()
                    If Doomed(ClsidKey, KeyName) Then MRegistry.DeleteSubKeyEx(RegistryHive.ClassesRoot, "CLSID\" & KeyName)
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Removes the ProgID's keys under HKEY_CLASSES_ROOT with the CLSID keys they name, and its
    ''' Addins entries for each host in Addins. With DottedProgIDs, the ProgIDs that start with
    ''' ProgId and a dot (such as "OfficeProgrammingHelper.NP") go too.
    ''' </summary>
    Public Sub UnregisterProgID(ByVal ProgId As String, ByVal DottedProgIDs As Boolean, ByVal Addins As EAddin())
        Try
            Dim Matches = Function(KeyName As String) KeyName = ProgId OrElse (DottedProgIDs AndAlso KeyName.StartsWith(ProgId & ".", StringComparison.OrdinalIgnoreCase))
            For Each vRegistryView As RegistryView In RegistryViews()
                Using ClassesRoot As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, vRegistryView)
                    For Each KeyName As String In ClassesRoot.GetSubKeyNames().Where(Matches)
                        Using ClsidKey As RegistryKey = ClassesRoot.OpenSubKey(KeyName & "\CLSID")
                            Dim Clsid As String = CStr(ClsidKey?.GetValue(""))
                            If Not String.IsNullOrEmpty(Clsid) Then ClassesRoot.DeleteSubKeyTree("CLSID\" & Clsid, False)
                        End Using
                        ClassesRoot.DeleteSubKeyTree(KeyName, False)
                    Next
                End Using

                Dim AddinsKeys As New List(Of String)
                For Each vAddin As EAddin In Addins
                    Select Case vAddin
                        Case EAddin.VBAx86
                            AddinsKeys.Add("Software\Microsoft\VBA\VBE\6.0\Addins")
                        Case EAddin.VBAx64
                            AddinsKeys.Add("Software\Microsoft\VBA\VBE\6.0\Addins64")
                        Case EAddin.Visio
                            AddinsKeys.Add("Software\Microsoft\Visio\Addins")
                            AddinsKeys.AddRange(GetOfficeVersionsKeys().Select(Function(Version) $"Software\Microsoft\Visio\{Version}\Addins"))
                        Case EAddin.VB6
                        Case Else
                            AddinsKeys.Add($"Software\Microsoft\Office\{vAddin}\Addins")
                            AddinsKeys.AddRange(GetOfficeVersionsKeys().Select(Function(Version) $"Software\Microsoft\Office\{Version}\{vAddin}\Addins"))
                    End Select
                Next
                Using CurrentUser As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, vRegistryView)
                    For Each AddinsKeyName As String In AddinsKeys
                        Using AddinsKey As RegistryKey = CurrentUser.OpenSubKey(AddinsKeyName, True)
                            If AddinsKey Is Nothing Then Continue For
                            For Each KeyName As String In AddinsKey.GetSubKeyNames().Where(Matches)
                                AddinsKey.DeleteSubKeyTree(KeyName, False)
                            Next
                        End Using
                    Next
                End Using
            Next
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class
