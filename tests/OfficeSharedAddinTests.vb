Imports Extensibility
Imports OfficeProgrammingHelper

Public Class OfficeSharedAddinTests

    ''' <summary>
    ''' The add-in connected to a stand-in Office application named Name, as Office connects it.
    ''' </summary>
    Private Function Connect(Name As String) As OfficeSharedAddin
        Dim Addin As New OfficeSharedAddin
        ' Called through the interface, as the host calls it. The application passed is an
        ' OfficeApplication whose name chooses the ribbon tab; no add-in instance is given.
        CType(Addin, IDTExtensibility2).OnConnection(New OfficeApplication(Name), ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Return Addin
    End Function

    ''' <summary>
    ''' Disconnects the add-in as Office does when it closes, so that the next one connects.
    ''' </summary>
    Private Sub Disconnect(Addin As OfficeSharedAddin)
        CType(Addin, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
    End Sub

    <Fact>
    Public Sub GetCustomUIPutsTheButtonOnTheTabThatFitsTheHost()
        ' An add-in that was never connected returns empty custom UI.
        Assert.Equal("", New OfficeSharedAddin().GetCustomUI(""))
        ' Each pair is a host application name and the idMso of the tab the button must go on.
        For Each Host In {("Microsoft Access", "TabHomeAccess"), ("Outlook", "TabAddIns"), ("Microsoft Excel", "TabHome")}
            Dim Addin = Connect(Host.Item1)
            Dim CustomUI = XDocument.Parse(Addin.GetCustomUI(""))
            Disconnect(Addin)
            ' LocalName ignores the markup's namespace, and Single also checks that there is
            ' exactly one tab and one button.
            Dim Tab = CustomUI.Descendants().Single(Function(e) e.Name.LocalName = "tab")
            Assert.Equal(Host.Item2, Tab.Attribute("idMso").Value)
            Assert.Equal("OpenVBAEditor", Tab.Descendants().Single(Function(e) e.Name.LocalName = "button").Attribute("onAction").Value)
        Next
    End Sub

    <Fact>
    Public Sub OpenVBAEditorAsksAccessAndWordToOpenTheEditor()
        Dim Access = Connect("Microsoft Access")
        ' Only the call with the VBAEH control is expected to reach Access, since Asked gets one
        ' entry; the Nothing call asks nothing.
        Access.OpenVBAEditor(Nothing)
        Access.OpenVBAEditor(New RibbonControl("VBAEH"))
        Assert.Equal({"RunCommand 525"}, CType(Instance(Access), OfficeApplication).Asked)
        Disconnect(Access)
        Dim Word = Connect("Microsoft Word")
        Word.OpenVBAEditor(New RibbonControl("VBAEH"))
        ' Word is asked to show the editor by setting its property, not by a command.
        Assert.Equal({"ShowVisualBasicEditor = True"}, CType(Instance(Word), OfficeApplication).Asked)
        Disconnect(Word)
    End Sub

    Private Function Instance(Addin As OfficeSharedAddin) As Object
        ' Reads the add-in's private Application field to reach the OfficeApplication and the
        ' requests it recorded.
        Return GetType(OfficeSharedAddin).GetField("Application", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Addin)
    End Function
End Class
