Imports Extensibility
Imports OfficeProgrammingHelper

Public Class OfficeSharedAddinTests

    ''' <summary>
    ''' The add-in connected to a stand-in Office application named Name, as Office connects it.
    ''' </summary>
    Private Function Connect(Name As String) As OfficeSharedAddin
        Dim Addin As New OfficeSharedAddin
        ' The add-in connects once in a process; each call stands for a new Office process.
        GetType(OfficeSharedAddin).GetField("Connected", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        CType(Addin, IDTExtensibility2).OnConnection(New OfficeApplication(Name), ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        Return Addin
    End Function

    <Fact>
    Public Sub GetCustomUIPutsTheButtonOnTheTabThatFitsTheHost()
        Assert.Equal("", New OfficeSharedAddin().GetCustomUI(""))
        For Each Host In {("Microsoft Access", "TabHomeAccess"), ("Outlook", "TabAddIns"), ("Microsoft Excel", "TabHome")}
            Dim CustomUI = XDocument.Parse(Connect(Host.Item1).GetCustomUI(""))
            Dim Tab = CustomUI.Descendants().Single(Function(e) e.Name.LocalName = "tab")
            Assert.Equal(Host.Item2, Tab.Attribute("idMso").Value)
            Assert.Equal("OpenVBAEditor", Tab.Descendants().Single(Function(e) e.Name.LocalName = "button").Attribute("onAction").Value)
        Next
    End Sub

    <Fact>
    Public Sub OpenVBAEditorAsksAccessAndWordToOpenTheEditor()
        Dim Access = Connect("Microsoft Access")
        Access.OpenVBAEditor(Nothing)
        Access.OpenVBAEditor(New RibbonControl("VBAEH"))
        Assert.Equal({"RunCommand 525"}, CType(Instance(Access), OfficeApplication).Asked)
        Dim Word = Connect("Microsoft Word")
        Word.OpenVBAEditor(New RibbonControl("VBAEH"))
        Assert.Equal({"ShowVisualBasicEditor = True"}, CType(Instance(Word), OfficeApplication).Asked)
    End Sub

    Private Function Instance(Addin As OfficeSharedAddin) As Object
        Return GetType(OfficeSharedAddin).GetField("Application", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Addin)
    End Function
End Class
