' Registers and runs a COM add-in that Office hosts load, adding a ribbon button that opens the
' Visual Basic editor. Register and UnRegister run at COM registration time. They walk each
' registry view and each Office application and version key under HKEY_CURRENT_USER, writing or
' removing the add-in entry through SetKeyValue and clearing the compatibility and disabled-item
' keys. At run time the host calls OnConnection, which stores the host application object. The
' host then calls GetCustomUI for the ribbon XML, whose button calls back into OpenVBAEditor.
' OnDisconnection clears the shared Connected flag so a later connection is accepted.
Option Compare Text
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports OfficeProgrammingHelper.Addin
Imports Extensibility

<Description(OfficeSharedAddin.Description),
ClassInterface(ClassInterfaceType.AutoDual),
Guid(OfficeSharedAddin.Guid), DisplayName(OfficeSharedAddin.DisplayName),
ClassAddin(EAddin.OfficeAddinsNoOutlook),
System.Runtime.InteropServices.ComVisible(True)>
Public Class OfficeSharedAddin
    Implements IDTExtensibility2
    Implements IRibbonExtensibility
    '
    Public Const Guid As String = "AAA00961-AA05-AA92-AAAA-000000000102"
    ''' <summary>
    ''' These constants also feed the Description, DisplayName and Guid attributes on the class, so
    ''' changing them changes what COM registration sees.
    ''' </summary>
    Public Const Description As String = "VBA code formater and error handler and help library"
    Public Const DisplayName As String = "Office Programming Helper"
    '
    Protected Application As Object
    Protected Addin As Object
    ''' <summary>
    ''' Set by OnConnection and cleared by OnDisconnection.
    ''' </summary>
    Private Shared Connected As Boolean
    '
    Public Shared Instance As OfficeSharedAddin
    '
    Private _VBAAddin As VBAIndent
    '
    Public IgnoreControl As Boolean
    '
    Friend Shared ReadOnly OfficeApplications() As String = New String() {"Word", "Excel", "Access", "InfoPath", "MSProject", "PowerPoint", "Publisher", "OneNote", "Outlook"}
    '
    Protected Sub InitializeAddin()

    End Sub
    '
    Private Shared Sub SetKeyValue(ByVal MainKey As RegistryKey, ByVal vType As Type, ByVal KeyPath As String, WordExcelAccess As Boolean)
        Try
            ' A missing application key means the entry is skipped, except when WordExcelAccess is
            ' True. In that case CreateSubKey below builds the whole path even if the application
            ' key is absent.
            Dim k As RegistryKey = MainKey.OpenSubKey(KeyPath)
            If k Is Nothing AndAlso Not WordExcelAccess Then Return

            Dim vProgId As String = vType.GetProgId
            ' Without a ProgId, the type's full name becomes the name of the Addins subkey.
            If String.IsNullOrEmpty(vProgId) Then vProgId = vType.FullName
            If k IsNot Nothing Then k.Close()
            Dim RelPath As String = KeyPath & "\Addins\" & vProgId
            k = MainKey.CreateSubKey(RelPath)
            If k IsNot Nothing Then k.Close()
            k = MainKey.OpenSubKey(RelPath, True)
            If k Is Nothing Then Return

            ' LoadBehavior 3 asks the host to load the add-in at startup; FriendlyName and
            ' Description are what the host's add-in list shows.
            k.SetValue("CommandLineSafe", 0, RegistryValueKind.DWord)
            k.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
            k.SetValue("FriendlyName", vType.GetDisplayName)
            k.SetValue("Description", vType.GetDescription)
            k.Close()
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    '
    <ComRegisterFunction()>
    Friend Shared Sub Register(t As Type)
        ' Called during COM registration through ComRegisterFunction. A single Try surrounds
        ' everything, so one exception stops the remaining keys and views.
        Try
            Dim vProgId As String = t.GetProgId
            If String.IsNullOrEmpty(vProgId) Then vProgId = GetType(VBAIndent).FullName
            '
            ' this will delete CLSID key under HKEY_CLASSES_ROOT where the obsolete ProgId dll path is stored.
            ' fix: delete the old registration of the CLSID if the Guid of this class is modified between two versions.
            RegistrationHelper.DeleteOldVersionKeys(Guid)
            '
            Dim OfficeVersions As String() = RegistrationHelper.GetOfficeVersionsKeys()
            ' On a 64-bit system, both the 32-bit and 64-bit views of HKEY_CURRENT_USER are
            ' written; otherwise only the 32-bit view is written.
            Dim RegViews As RegistryView()
            If Environment.Is64BitOperatingSystem Then
                RegViews = New RegistryView() {RegistryView.Registry32, RegistryView.Registry64}
            Else
                RegViews = New RegistryView() {RegistryView.Registry32}
            End If
            '
            For Each RegVew As RegistryView In RegViews
                Dim CurrUser As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegVew)
                '
                SetKeyValue(MainKey:=CurrUser, vType:=t, KeyPath:="Software\Microsoft\Visio", WordExcelAccess:=False)
                For Each Key As String In OfficeVersions
                    SetKeyValue(MainKey:=CurrUser, vType:=t, KeyPath:=String.Format("Software\Microsoft\Visio\{0}", Key), WordExcelAccess:=False)
                Next
                '
                For Each Key As String In OfficeApplications
                    Dim WordExcelAccess As Boolean
                    ' Only Word, Excel and Access get their entry created when the application key
                    ' is missing. Select Case compares case-insensitively under Option Compare
                    ' Text.
                    Select Case Key
                        Case "Word", "Excel", "Access"
                            WordExcelAccess = True
                        Case Else
                            WordExcelAccess = False
                    End Select
                    SetKeyValue(MainKey:=CurrUser, vType:=t, KeyPath:=String.Format("Software\Microsoft\Office\{0}", Key),
                                WordExcelAccess:=WordExcelAccess)
                    ' AddinCleanLoad and AddinUsage under OfficeCompat are removed per
                    ' application, tree first; missing keys are ignored because
                    ' throwOnMissingSubKey is False.
                    CurrUser.DeleteSubKeyTree(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinCleanLoad", Key), False)
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinCleanLoad", Key), False)
                    CurrUser.DeleteSubKeyTree(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinUsage", Key), False)
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinUsage", Key), False)
                    For Each Version As String In OfficeVersions
                        SetKeyValue(MainKey:=CurrUser, vType:=t, KeyPath:=String.Format("Software\Microsoft\Office\{0}\{1}", Version, Key),
                                    WordExcelAccess:=WordExcelAccess)
                        ' Resiliency\DisabledItems, where the host records add-ins it has
                        ' disabled, is removed for each version and application.
                        CurrUser.DeleteSubKey(String.Format("Software\Microsoft\Office\{0}\{1}\Resiliency\DisabledItems", Version, Key), False)
                    Next Version
                Next Key
            Next RegVew
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    '
    <ComUnregisterFunction()>
    Friend Shared Sub UnRegister(t As Type)
        ' Mirrors Register. It removes the CLSID and ProgId keys under HKEY_CLASSES_ROOT through
        ' MRegistry.DeleteSubKeyEx, then the same per-user entries and compatibility keys; deletes
        ' passing False ignore keys that are already gone.
        Try
            Dim vProgId As String = t.GetProgId
            If String.IsNullOrEmpty(vProgId) Then vProgId = GetType(VBAIndent).FullName
            '
            MRegistry.DeleteSubKeyEx(RegistryHive.ClassesRoot, String.Format("CLSID\{{{0}}}", Guid))
            '
            MRegistry.DeleteSubKeyEx(RegistryHive.ClassesRoot, vProgId)
            '
            Dim OfficeVersions As String() = RegistrationHelper.GetOfficeVersionsKeys()
            Dim RegViews As RegistryView()
            If Environment.Is64BitOperatingSystem Then
                RegViews = New RegistryView() {RegistryView.Registry32, RegistryView.Registry64}
            Else
                RegViews = New RegistryView() {RegistryView.Registry32}
            End If
            '
            For Each RegVew As RegistryView In RegViews
                Dim CurrUser As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegVew)
                '
                CurrUser.DeleteSubKey("Software\Microsoft\Visio\Addins\" & vProgId, False)
                '
                For Each Key As String In OfficeVersions
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\Visio\{0}\Addins\", Key) & vProgId, False)
                Next
                '
                For Each Key As String In OfficeApplications
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\Office\{0}\Addins\", Key) & vProgId, False)
                    CurrUser.DeleteSubKeyTree(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinCleanLoad", Key), False)
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinCleanLoad", Key), False)
                    CurrUser.DeleteSubKeyTree(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinUsage", Key), False)
                    CurrUser.DeleteSubKey(String.Format("Software\Microsoft\OfficeCompat\{0}\AddinUsage", Key), False)
                    For Each Version As String In OfficeVersions
                        CurrUser.DeleteSubKey(String.Format("Software\Microsoft\Office\{0}\{1}\Addins\", Version, Key) & vProgId, False)
                        CurrUser.DeleteSubKey(String.Format("Software\Microsoft\Office\{0}\{1}\Resiliency\DisabledItems", Version, Key), False)
                    Next Version
                Next Key
            Next RegVew
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    '
    Private Sub BootAddin()
        Try
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    '
    Protected Sub OnDisconnection(RemoveMode As ext_DisconnectMode, ByRef custom As Array) Implements IDTExtensibility2.OnDisconnection
        ' Connected is cleared before any early return, so the next OnConnection is accepted even
        ' when nothing else here runs.
        Try
            Connected = False
            If Application Is Nothing OrElse _VBAAddin Is Nothing Then Return
            Dim VB As Object = Nothing
            ' Reading VBE on the late-bound host may throw; the empty Catch leaves VB as Nothing,
            ' which then returns.
            Try
                VB = Application.VBE
            Catch
            End Try
            If VB Is Nothing Then Return
            ' VBAIndent's own disconnection runs only when the host's VBE reports no add-ins.
            If Application.VBE.Addins.Count = 0 Then _VBAAddin.OnDisconnection()
        Catch ex As Exception
            _ErrMsg.ErrMsg(ex)
        End Try
    End Sub
    '
    Public Sub OnConnection(vApplication As Object, ConnectMode As ext_ConnectMode, addInInst As Object, ByRef custom As Array) Implements IDTExtensibility2.OnConnection
        ' Connected is Shared, so a second connection in the same process is ignored until the
        ' first disconnects. A Nothing application is reported but still counts as connected.
        If Not Connected Then
            Connected = True
            Try
                ' Instance gives other code a shared reference to the connected add-in.
                Instance = Me
                ' Application is late-bound, so Name, VBE, RunCommand and ShowVisualBasicEditor
                ' are resolved at run time, and a member the host lacks raises an exception that
                ' the callers catch.
                Application = vApplication
                [Addin] = addInInst
                If vApplication Is Nothing Then _ErrMsg.ErrMsg("OfficeProgrammingHelper OfficeSharedAddin OnConnection vApplication Is Nothing", False, "", False)
            Catch ex As Exception
                _ErrMsg.ErrMsg(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the host's Name, or "" when the late-bound call fails, so callers can Select on the
    ''' result without their own handler.
    ''' </summary>
    Public Function ApplicationName() As String
        Try
            Return Application.Name
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns "" until OnConnection has stored a host. Otherwise it returns ribbon XML that adds
    ''' one button to the host's Home tab, or to the Add-Ins tab in Outlook.
    ''' </summary>
    Public Function GetCustomUI(ByVal RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        Try
            If Application Is Nothing Then
                Return ""
            End If
            Dim vTab As String = "TabHome"
            ' Comparisons are case-insensitive under Option Compare Text; an unmatched or empty
            ' name keeps TabHome.
            Select Case ApplicationName()
                Case "Microsoft Access"
                    vTab = "TabHomeAccess"
                Case "Outlook"
                    vTab = "TabAddIns"
                Case Else

            End Select
            ' onAction names OpenVBAEditor, which the host calls by name on this COM-visible
            ' class, so renaming that method or changing its signature breaks the button.
            Return "<customUI xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" & vbCrLf & _
                    "<ribbon>" & vbCrLf & _
                    "<tabs>" & vbCrLf & _
                    "<tab idMso=""" & vTab & """>" & vbCrLf & _
                    "<group id=""CustomGroup"" label=""VBA"">" & vbCrLf & _
                    "<button id=""VBAEH"" label=""Open VBE Window"" size=""large"" screentip=""Open VBE Window"" " & vbCrLf & _
                    "onAction=""OpenVBAEditor"" imageMso=""ModuleInsert""/>" & vbCrLf & _
                    "</group>" & vbCrLf & _
                    "</tab>" & vbCrLf & _
                    "</tabs>" & vbCrLf & _
                    "</ribbon>" & vbCrLf & _
                    "</customUI>"
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function
    '
    Public ReadOnly Property VBAAddin() As VBAIndent
        Get
            Return _VBAAddin
        End Get
    End Property
    ''' <summary>
    ''' Opens the editor in a host-specific way. Access goes through RunCommand with a command id,
    ''' Word sets ShowVisualBasicEditor, and any other host gets the Alt+F11 keystroke.
    ''' </summary>
    Public Sub OpenVBAEditor(control As Microsoft.Office.Core.IRibbonControl)
        Try
            If Application Is Nothing Then Return
            Try
                If control Is Nothing Then Return
                Select Case ApplicationName()
                    Case "Microsoft Access"
                        Application.RunCommand(525)
                    Case "Microsoft Word"
                        Application.ShowVisualBasicEditor = True
                    Case Else
                        ' "%{F11}" is SendKeys notation for Alt+F11, and the keystroke goes to
                        ' whichever window has focus.
                        My.Computer.Keyboard.SendKeys("%{F11}")
                End Select
            Catch ex As Exception
                _ErrMsg.ErrMsg(ex)
            End Try
        Catch ex As Exception
            _ErrMsg.ErrMsg(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing for every control; the ribbon XML uses imageMso and names no getImage
    ''' callback.
    ''' </summary>
    Public Function GetImage(ByVal control As IRibbonControl) As Object 'Get image for the specified control.
        Try
            Return Nothing
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function
    '
    Protected Overridable Sub OnAddInsUpdate(ByRef custom As Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub
    '
    Protected Overridable Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub
    '
    Protected Overridable Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub
    '
End Class
