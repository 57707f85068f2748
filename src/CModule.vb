' Wraps one VBE code module and works on its whole text: reading it, hashing it, listing or
' counting its procedures by walking the module's line map, and re-indenting it. Indenting cuts
' the text into one piece per procedure at each End Sub/Function/Property, lets CProcedure indent
' each piece and concatenates the results. The module is rewritten only when some piece reports a
' change. Option Compare Text makes every String = and <> here case-insensitive, so text that
' differs only in letter case counts as unchanged. On an exception, ErrMsg decides whether to stop
' in the debugger, and the method then returns an empty or unchanged value.
Option Compare Text
Option Explicit On
Imports Microsoft.Vbe.Interop
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CModule
    ''' <summary>
    ''' The wrapped module; when it is Nothing, most methods return an empty result without touching
    ''' it.
    ''' </summary>
    Private CodeModule As CodeModule

    Sub New(Byval codeModule As CodeModule)
        Me.CodeModule = codeModule
    End Sub

    ''' <summary>
    ''' Lists each procedure as "Module.Name", adding " Get", " Set" or " Let" for property
    ''' accessors so the accessors of one property stay distinct. Returns Nothing when no module is
    ''' wrapped.
    ''' </summary>
    Public Function GetProcNames() As List(Of String)
        If Me.CodeModule Is Nothing Then Return Nothing
        GetProcNames = New List(Of String)
        With Me.CodeModule
        ' Starts on the first line after the declarations. Each pass asks which procedure owns
        ' line i, then jumps to its start line plus its line count, which is the line just past
        ' that procedure.
        Dim i As Integer = .CountOfDeclarationLines + 1
        Dim ProcKind As vbext_ProcKind
        Dim ProcName As String
        Do While i < .CountOfLines
            ProcName = .ProcOfLine(i, ProcKind)

            'Get additional procedure information
            Dim lProcStartLine As Integer = .ProcStartLine(ProcName, ProcKind)
            Dim lProcCountLines As Integer = .ProcCountLines(ProcName, ProcKind)
                Select Case ProcKind
                    Case vbext_ProcKind.vbext_pk_Get
                        ProcName &= " Get"
                    Case vbext_ProcKind.vbext_pk_Set
                        ProcName &= " Set"
                    Case vbext_ProcKind.vbext_pk_Let
                        ProcName &= " Let"
                End Select
                GetProcNames.Add(Me.CodeModule.Name & "." & ProcName)
                i = lProcStartLine + lProcCountLines
            Loop
        End With
    End Function

    Friend Function GetText() As String
        Try
            ' Trailing spaces and line breaks are stripped, so the module text and Indent's output
            ' compare equal when only trailing blanks differ.
            GetText = CodeModule(1, CodeModule.CountOfLines).TrimEnd(" "c, vbCr, vbLf)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Friend Sub IndentApplay(ByVal bShowMsg As Boolean)
        Try
            If CodeModule Is Nothing Then Exit Sub
            Dim CodeModuleText As String = GetText()
            Dim NewText As String
            NewText = Indent(CodeModuleText)

            ' A difference only in letter case or trailing blanks counts as no change here, so the
            ' module is left as it is.
            If CodeModuleText = NewText Then
                If bShowMsg Then MsgBox("No Change")
            Else
                CodeModule.DeleteLines(1, CodeModule.CountOfLines)
                CodeModule.InsertLines(1, NewText)
                If bShowMsg Then MsgBox("Done")
            End If
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    Friend Function Indent() As String
        If CodeModule Is Nothing Then Return ""

        Dim CodeModuleText As String = GetText()
        Return Indent(CodeModuleText)
    End Function

    ''' <summary>
    ''' Returns the input unchanged in four cases: no procedure changed, CProcedure returns an empty
    ''' or "-" result for a piece, or an error occurs. This way a failure never produces partially
    ''' indented text.
    ''' </summary>
    Friend Function Indent(ByVal CodeModuleText As String) As String
        Try
            Dim ChangedByTool As Boolean

            If String.IsNullOrWhiteSpace(CodeModuleText) Then Return CodeModuleText

            CodeModuleText = CProcedure.FixInLineEnd(CodeModuleText)

            Dim ListOfProc() As String = GetProcedures(CodeModuleText)

            Dim NewText As String = ""

            For Each Proc In ListOfProc

                ' The piece after the last End line is usually empty and is skipped.
                If String.IsNullOrWhiteSpace(Proc) Then Continue For

                Dim Procedure As New CProcedure(CodeModule?.Name, Proc)
                Dim ProcCode As String = Procedure.Indent(TriState.UseDefault, EAdd.UseDefault)

                If Not String.IsNullOrWhiteSpace(Proc) Then
                    If String.IsNullOrWhiteSpace(ProcCode) OrElse ProcCode = "-" Then
                        Return CodeModuleText
                    End If
                End If

                If Procedure.ProcedureChanged Then
                    ChangedByTool = True
                End If

                NewText &= ProcCode
                Application.DoEvents()
            Next

            If ChangedByTool Then
                Return NewText.TrimEnd(" "c, vbCr, vbLf)
            Else
                Return CodeModuleText
            End If
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return CodeModuleText
        End Try
    End Function

    ''' <summary>
    ''' Inserts a marker line after every End Sub, End Function or End Property, then splits on that
    ''' marker. A line number, a colon or a continuation may sit between End and the keyword. For
    ''' example, "Sub A()\r\nEnd Sub\r\nSub B()" gives "Sub A()\r\nEnd Sub" and "\r\nSub B()". Each
    ''' piece keeps its leading line break, so joining the pieces restores the input.
    ''' </summary>
    Private Function GetProcedures(ByVal ModuleOrClassText As String) As String()
        Try
            ' This is a Static local in an instance method, so the regex is built once for each
            ' CModule instance.
            Static SplitRegex As New Regex("(?<Spliter>^ *\d*:? *End +(_ *\r\n? *)?(Sub|Function|Property)\b)", CStatment.GetRegexOpt(RegexOptions.Multiline Or RegexOptions.ExplicitCapture Or RegexOptions.Singleline))
            Dim ListOfProc() As String = Split(SplitRegex.Replace(ModuleOrClassText, "${Spliter}" & vbCrLf & "'.Spliter.'" & vbCrLf), vbCrLf & "'.Spliter.'" & vbCrLf)
            ' Joining must reproduce the input exactly. It differs, for example, when the text
            ' already contained the marker line; Nothing is then returned.
            If Join(ListOfProc, "") <> ModuleOrClassText Then
                ErrMsg("Error in spliting procedures", True, "", False)
                Return Nothing
            End If
            Return ListOfProc
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Friend Function GetDeclaration() As String
        Try
            ' The read is null-conditional, so a missing module gives 0. A missing module and a
            ' module with no declaration lines both return an empty string.
            If (CodeModule?.CountOfDeclarationLines).GetValueOrDefault() = 0 Then Return ""
            Return CodeModule(1, CodeModule.CountOfDeclarationLines)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    Friend Function GetHash() As String
        Try
            If CodeModule Is Nothing Then Return ""
            ' Reads the raw text without the trailing trim that GetText applies, so trailing blank
            ' lines change the hash.
            Dim CodeModuleText As String = CodeModule(1, CodeModule.CountOfLines)

            Return GetHash(CodeModuleText)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Hashes the UTF-8 bytes with MD5 and returns 32 uppercase hex digits, two per byte. Blank
    ''' text returns an empty string.
    ''' </summary>
    Friend Function GetHash(ByVal CodeModuleText As String) As String
        If String.IsNullOrWhiteSpace(CodeModuleText) Then Return ""
        Using md5Hash = MD5.Create()
            Dim data As Byte() = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(CodeModuleText))
            Dim s As StringBuilder = New StringBuilder()
            For i = 0 To data.Length - 1
                s.Append(data(i).ToString("X2"))
            Next
            Return s.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Uses the same line walk as GetProcNames and counts one per procedure, so each property
    ''' accessor is counted separately.
    ''' </summary>
    Friend Function GetProcedureCount() As UInt16
        If CodeModule Is Nothing Then Return 0
        Dim iProcedures As UInt16
        Dim ProcKind As vbext_ProcKind
        Dim ProcName As String
        With CodeModule
            Dim i As Integer = .CountOfDeclarationLines + 1
            Do While i < .CountOfLines
                iProcedures += 1US
                ProcName = .ProcOfLine(i, ProcKind)

                'Get additional procedure information
                Dim lProcStartLine As Integer = .ProcStartLine(ProcName, ProcKind)
                Dim lProcCountLines As Integer = .ProcCountLines(ProcName, ProcKind)

                i = lProcStartLine + lProcCountLines
            Loop
        End With
        Return iProcedures
    End Function

    Friend Function GetProcDeclares() As List(Of CProcDeclare)

        MsgBox("Not yet")
        Return Nothing
    End Function

    Friend Class Component
        Public ReadOnly Property Type As vbext_ComponentType
        Public ReadOnly Property VBComponent As VBComponent
        Public ReadOnly Property CodeModuleName As String
        Public ReadOnly Property MD5 As String
        Public ReadOnly Property CountOfLines As Integer
    End Class

End Class

Friend Class CProcDeclare
    Public CodeModuleName As String
    Public Name As String
    Public Kind As EKind

    ''' <summary>
    ''' Starts at the value of vbext_pk_Proc; the members that follow are numbered consecutively
    ''' from there.
    ''' </summary>
    Friend Enum EKind
        NotSet = vbext_ProcKind.vbext_pk_Proc
        PropertyLet
        PropertySet
        PropertyGet
        [Sub]
        [Function]
    End Enum

    ''' <summary>
    ''' Sub takes the same value as EKind.Sub, so Sub and Function match EKind numerically; Property
    ''' comes right after Function.
    ''' </summary>
    Friend Enum EMainKind
        NotSet = vbext_ProcKind.vbext_pk_Proc
        [Sub] = EKind.Sub
        [Function]
        [Property]
    End Enum

    ''' <summary>
    ''' The kind name, a space and the procedure name. For example, Kind PropertyGet with Name Foo
    ''' gives "PropertyGet Foo".
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Key = Kind.ToString & " " & Name
        End Get
    End Property

End Class
