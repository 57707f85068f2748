' Stand-in for the hosts that load the program: the VBA editor (which loads Addin.VBAIndent), the
' Office applications (which load OfficeSharedAddin) and a VBA macro (which creates the COM classes).
' It does the host's part and no more, on the object-model stand-in in stubs/ObjectModel, and loads
' the program's classes with CreateObject by the ProgIds that the program's registration wrote.
'
'   editor FILE... [caret LINE] [click CAPTION] [type TEXT]...
'   office KEY NAME
'   call PROGID MEMBER [ARG...]
Imports System.Text.RegularExpressions
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.Vbe.Interop
Imports Microsoft.Win32

Module Host

    Sub Main(Args As String())
        ' The in-process server that COM would load for the ProgIds: the program beside this one.
        Reflection.Assembly.Load("OfficeProgrammingHelper")
        Select Case Args(0)
            Case "editor" : Editor(Args.Skip(1).ToList())
            Case "office" : Office(Args(1), Args(2))
            Case "call" : CallMember(Args(1), Args(2), Args.Skip(3).ToArray())
        End Select
    End Sub

    ''' <summary>
    ''' The ProgIds under the current user's Addins key that load at startup (LoadBehavior 3).
    ''' </summary>
    Private Function StartupAddins(AddinsKey As String) As List(Of String)
        Dim ProgIds As New List(Of String)
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(AddinsKey)
            If Key Is Nothing Then Return ProgIds
            For Each ProgId As String In Key.GetSubKeyNames()
                Using Addin As RegistryKey = Key.OpenSubKey(ProgId)
                    If CInt(Addin.GetValue("LoadBehavior", 0)) = 3 Then ProgIds.Add(ProgId)
                End Using
            Next
        End Using
        Return ProgIds
    End Function

    Private Function Connect(ProgId As String, Application As Object, AddInInst As Object) As IDTExtensibility2
        Dim Addin As IDTExtensibility2 = CreateObject(ProgId)
        Addin.OnConnection(Application, ext_ConnectMode.ext_cm_Startup, AddInInst, Nothing)
        Return Addin
    End Function

    Private Sub PrintBars(VBE As VBE)
        For Each Bar As String In {"Add-Ins", "Edit"}
            Console.WriteLine(Bar & ": " & String.Join(" | ", VBE.CommandBars(Bar).Controls.Cast(Of CommandBarControl)().Select(Function(c) c.Caption)))
        Next
    End Sub

    ''' <summary>
    ''' The editor with one project whose modules are the files, the first in the active code pane.
    ''' </summary>
    Private Sub Editor(Words As List(Of String))
        Dim VBE As New VBE
        Dim Files = Words.TakeWhile(Function(w) Not {"caret", "click", "type"}.Contains(w)).ToList()
        For Each File As String In Files
            Dim Component As VBComponent = VBE.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule)
            Component.Name = IO.Path.GetFileNameWithoutExtension(File)
            Component.CodeModule.AddFromString(IO.File.ReadAllText(File))
        Next
        VBE.ActiveCodePane = VBE.ActiveVBProject.VBComponents.Cast(Of VBComponent)().First().CodeModule.CodePane
        Dim Addins As New List(Of IDTExtensibility2)
        For Each ProgId As String In StartupAddins("Software\Microsoft\VBA\VBE\6.0\Addins")
            Dim AddIn As New AddIn
            VBE.Addins.Add(AddIn)
            Addins.Add(Connect(ProgId, VBE, AddIn))
        Next
        PrintBars(VBE)
        Dim Pane As CodePane = VBE.ActiveCodePane
        For i As Integer = Files.Count To Words.Count - 2 Step 2
            Dim Word As String = Words(i + 1)
            Select Case Words(i)
                Case "caret"
                    Pane.SetSelection(CInt(Word), 1, CInt(Word), 1)
                Case "click"
                    Dim Button = From Bar As CommandBar In VBE.CommandBars, Control As CommandBarControl In Bar.Controls
                                 Where Control.Caption.TrimStart("√"c, " "c) = Word Select Control
                    CType(Button.First(), CommandBarButton).Execute()
                Case "type"
                    ' A person pauses before typing and after Enter; the auto-indent timer acts
                    ' then, every Settings.AutoIndentInterval (500 ms).
                    Threading.Thread.Sleep(1500)
                    Dim Line As Integer
                    Pane.GetSelection(Line, Nothing, Nothing, Nothing)
                    Pane.CodeModule.ReplaceLine(Line, Word & vbCrLf)
                    Pane.SetSelection(Line + 1, 1, Line + 1, 1)
                    Threading.Thread.Sleep(1500)
            End Select
        Next
        For Each Component As VBComponent In VBE.ActiveVBProject.VBComponents
            Console.WriteLine("' ---- " & Component.Name)
            Console.WriteLine(Component.CodeModule(1, Component.CodeModule.CountOfLines))
        Next
        For Each Addin As IDTExtensibility2 In Addins
            Addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Next
        PrintBars(VBE)
    End Sub

    ''' <summary>
    ''' The Office application whose registry key is Key and whose Application.Name is Name: it
    ''' shows each add-in's ribbon and clicks its button.
    ''' </summary>
    Private Sub Office(Key As String, Name As String)
        Dim Application As New OfficeApplication(Name)
        For Each ProgId As String In StartupAddins($"Software\Microsoft\Office\{Key}\Addins")
            Dim Addin As IDTExtensibility2 = Connect(ProgId, Application, Nothing)
            Dim CustomUI As String = CType(Addin, IRibbonExtensibility).GetCustomUI("")
            Console.WriteLine(CustomUI)
            For Each Button As Match In Regex.Matches(CustomUI, "<button id=""(?<Id>[^""]*)""[^>]*onAction=""(?<Action>[^""]*)""")
                CallByName(Addin, Button.Groups("Action").Value, CallType.Method, New RibbonControl(Button.Groups("Id").Value))
            Next
            Console.WriteLine(String.Join(vbLf, Application.Asked))
            Addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' One macro line: CreateObject(ProgId), then Member (a dotted path goes through the
    ''' properties) late bound with the arguments, numbers as numbers.
    ''' </summary>
    Private Sub CallMember(ProgId As String, Member As String, Words As String())
        Dim Target As Object = CreateObject(ProgId)
        Dim Path As String() = Member.Split("."c)
        For Each PropertyName As String In Path.Take(Path.Length - 1)
            Target = CallByName(Target, PropertyName, CallType.Get)
        Next
        Dim Arguments As Object() = Words.Select(Function(w) ToArgument(w)).ToArray()
        Dim CopyBack As Boolean() = Arguments.Select(Function(a) True).ToArray()
        Dim Result As Object = NewLateBinding.LateGet(Target, Nothing, Path.Last(), Arguments, Nothing, Nothing, CopyBack)
        Console.WriteLine(Result)
        If Arguments.Length > 0 Then Console.WriteLine("Arguments after the call: " & String.Join(", ", Arguments))
    End Sub

    Private Function ToArgument(Word As String) As Object
        Dim Whole As Integer, Number As Double
        If Integer.TryParse(Word, Whole) Then Return Whole
        If Double.TryParse(Word, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then Return Number
        Return Word
    End Function

End Module
