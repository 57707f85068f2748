' Stand-in for the VBA editor's object model (Microsoft.Vbe.Interop), with only the members that the
' project calls. It does the editor's work in memory: a code module holds its lines, and procedures
' are found from their Sub/Function/Property declarations and End lines.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Vbe.Interop

    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
        vbext_pk_Let = 1
        vbext_pk_Set = 2
        vbext_pk_Get = 3
    End Enum

    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
    End Enum

    ''' <summary>
    ''' The editor with one project, its "Add-Ins" menu bar and "Edit" toolbar, each holding one
    ''' built-in control.
    ''' </summary>
    Public Class VBE
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Windows As New Windows
        Public ReadOnly Property Addins As New Addins
        Public Property ActiveVBProject As New VBProject
        Public Property ActiveCodePane As CodePane

        Public Sub New()
            CommandBars.Add("Add-Ins").Controls.AddBuiltIn("Add-In Manager...")
            CommandBars.Add("Edit").Controls.AddBuiltIn("Indent")
        End Sub
    End Class

    Public Class AddIn
    End Class

    Public Class Addins
        Inherits ObjectModel.Collection(Of AddIn)
    End Class

    Public Class CommandBarEvents
    End Class

    Public Class Reference
    End Class

    Public Class Window
        Public Property Visible As Boolean
    End Class

    Public Class Windows
        ''' <summary>
        ''' Creates the control named by ProgId, hands it back in DocObj and returns its window.
        ''' </summary>
        Public Function CreateToolWindow(AddInInst As AddIn, ProgId As String, Caption As String, GuidPosition As String, ByRef DocObj As Object) As Window
            DocObj = CreateObject(ProgId)
            Return New Window
        End Function
    End Class

    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Implements IEnumerable

        Private ReadOnly Items As New List(Of VBComponent)

        ''' <summary>
        ''' A new module named Module1, Module2, ... (the first free name).
        ''' </summary>
        Public Function Add(ComponentType As vbext_ComponentType) As VBComponent
            Dim Number As Integer = 1
            While Items.Exists(Function(c) c.Name = "Module" & Number)
                Number += 1
            End While
            Dim Component As New VBComponent With {.Name = "Module" & Number}
            Items.Add(Component)
            Return Component
        End Function

        ''' <summary>
        ''' Adds the module saved in FileName, named by its Attribute VB_Name line; Attribute lines
        ''' are not part of the code. The editor takes Windows paths.
        ''' </summary>
        Public Function Import(FileName As String) As VBComponent
            Dim Component As VBComponent = Add(vbext_ComponentType.vbext_ct_StdModule)
            Dim Code As New List(Of String)
            For Each Line As String In IO.File.ReadAllLines(FileName.Replace("\"c, IO.Path.DirectorySeparatorChar))
                Dim NameMatch As Match = Regex.Match(Line, "^Attribute VB_Name = ""(.+)""")
                If NameMatch.Success Then
                    Component.Name = NameMatch.Groups(1).Value
                ElseIf Not Line.StartsWith("Attribute ") Then
                    Code.Add(Line)
                End If
            Next
            Component.CodeModule.AddFromString(String.Join(vbCrLf, Code))
            Return Component
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class VBComponent
        Public Property Name As String
        Public ReadOnly Property CodeModule As CodeModule

        Public Sub New()
            CodeModule = New CodeModule(Me)
        End Sub
    End Class

    Public Class CodePane
        Public ReadOnly Property CodeModule As CodeModule
        Private Selection As Integer() = {1, 1, 1, 1}

        Friend Sub New(CodeModule As CodeModule)
            Me.CodeModule = CodeModule
        End Sub

        Public Sub GetSelection(ByRef StartLine As Integer, ByRef StartColumn As Integer, ByRef EndLine As Integer, ByRef EndColumn As Integer)
            StartLine = Selection(0) : StartColumn = Selection(1) : EndLine = Selection(2) : EndColumn = Selection(3)
        End Sub

        Public Sub SetSelection(StartLine As Integer, StartColumn As Integer, EndLine As Integer, EndColumn As Integer)
            Selection = {StartLine, StartColumn, EndLine, EndColumn}
        End Sub
    End Class

    Public Class CodeModule
        Private ReadOnly Component As VBComponent
        Private ReadOnly Code As New List(Of String)
        Public ReadOnly Property CodePane As CodePane

        Private Shared ReadOnly HeaderRegex As New Regex("^\s*((Public|Private|Friend)\s+)?(Static\s+)?(Sub|Function|Property\s+(?<Kind>Get|Let|Set))\s+(?<Name>\w+)", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
        Private Shared ReadOnly EndRegex As New Regex("^\s*(\d+:?\s*)?End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase)

        Friend Sub New(Component As VBComponent)
            Me.Component = Component
            CodePane = New CodePane(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Component.Name
            End Get
        End Property

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return Code.Count
            End Get
        End Property

        ''' <summary>
        ''' The lines before the first procedure, up to the last one that is neither blank nor a
        ''' comment: comments above a procedure belong to it.
        ''' </summary>
        Public ReadOnly Property CountOfDeclarationLines As Integer
            Get
                Dim Procs As List(Of Procedure) = Procedures()
                Return If(Procs.Count = 0, DeclarationsBefore(Code.Count + 1), Procs(0).StartLine - 1)
            End Get
        End Property

        Private Function DeclarationsBefore(Line As Integer) As Integer
            Dim Last As Integer = Line - 1
            While Last > 0 AndAlso (Code(Last - 1).Trim() = "" OrElse Code(Last - 1).Trim().StartsWith("'"))
                Last -= 1
            End While
            Return Last
        End Function

        Default Public ReadOnly Property Lines(StartLine As Integer, Count As Integer) As String
            Get
                Return String.Join(vbCrLf, Code.Skip(StartLine - 1).Take(Count))
            End Get
        End Property

        ''' <summary>
        ''' Inserts the lines of Text before line Line; past the end they are appended. No text
        ''' inserts nothing.
        ''' </summary>
        Public Sub InsertLines(Line As Integer, Text As String)
            If String.IsNullOrEmpty(Text) Then Exit Sub
            Code.InsertRange(Math.Min(Line - 1, Code.Count), Regex.Split(Text, "\r\n|\r|\n"))
        End Sub

        Public Sub DeleteLines(StartLine As Integer, Optional Count As Integer = 1)
            Code.RemoveRange(StartLine - 1, Count)
        End Sub

        Public Sub ReplaceLine(Line As Integer, Text As String)
            DeleteLines(Line)
            InsertLines(Line, Text)
        End Sub

        ''' <summary>
        ''' Adds the text after the declarations.
        ''' </summary>
        Public Sub AddFromString(Text As String)
            InsertLines(CountOfDeclarationLines + 1, Text)
        End Sub

        Public Function ProcOfLine(Line As Integer, ByRef ProcKind As vbext_ProcKind) As String
            Dim Proc As Procedure = Procedures().Find(Function(p) p.StartLine <= Line AndAlso Line <= p.EndLine)
            If Proc Is Nothing Then Return ""
            ProcKind = Proc.Kind
            Return Proc.Name
        End Function

        Public Function ProcStartLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Return Find(ProcName, ProcKind).StartLine
        End Function

        Public Function ProcCountLines(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            With Find(ProcName, ProcKind)
                Return .EndLine - .StartLine + 1
            End With
        End Function

        Private Class Procedure
            Public Name As String
            Public Kind As vbext_ProcKind
            Public StartLine, BodyLine, EndLine As Integer
        End Class

        Private Function Find(ProcName As String, ProcKind As vbext_ProcKind) As Procedure
            Dim Proc As Procedure = Procedures().Find(Function(p) String.Equals(p.Name, ProcName, StringComparison.OrdinalIgnoreCase) AndAlso p.Kind = ProcKind)
            If Proc Is Nothing Then Throw New ArgumentException("Sub or Function not defined: " & ProcName)
            Return Proc
        End Function

        ''' <summary>
        ''' A procedure starts right after the previous one's End line (the first, after the
        ''' declarations) and ends at its own End line; the last one also takes the lines after it.
        ''' </summary>
        Private Function Procedures() As List(Of Procedure)
            Dim Result As New List(Of Procedure)
            Dim Current As Procedure = Nothing
            For i As Integer = 1 To Code.Count
                If Current Is Nothing Then
                    Dim Header As Match = HeaderRegex.Match(Code(i - 1))
                    If Header.Success Then
                        Current = New Procedure With {.Name = Header.Groups("Name").Value, .BodyLine = i}
                        Select Case Header.Groups("Kind").Value.ToLower()
                            Case "get" : Current.Kind = vbext_ProcKind.vbext_pk_Get
                            Case "let" : Current.Kind = vbext_ProcKind.vbext_pk_Let
                            Case "set" : Current.Kind = vbext_ProcKind.vbext_pk_Set
                        End Select
                    End If
                ElseIf EndRegex.IsMatch(Code(i - 1)) Then
                    Current.EndLine = i
                    Result.Add(Current)
                    Current = Nothing
                End If
            Next
            If Result.Count = 0 Then Return Result
            Result(0).StartLine = DeclarationsBefore(Result(0).BodyLine) + 1
            For i As Integer = 1 To Result.Count - 1
                Result(i).StartLine = Result(i - 1).EndLine + 1
            Next
            Result(Result.Count - 1).EndLine = Code.Count
            Return Result
        End Function
    End Class

End Namespace
