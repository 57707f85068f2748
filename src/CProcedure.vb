' Parses the text of one VBA procedure into the lines above it, its declaration, its body, its End
' line and the lines after it, and can rebuild, compare and reformat that text. The constructor
' splits the text into statements with CStatment and fills three parallel body lists (full, little
' and tiny form of each statement), which Add extends and the indexers read. Indent classifies
' each tiny form to pick an indent level and an optional line number, overwrites the full forms
' with the result, may wrap the body in an On Error handler, and returns GetProcedureText.
' HeaderFooterChanged and ProcedureChanged compare the stored original statements against the
' current parts. Option Compare Text makes every =, <> and Select Case on strings here ignore
' letter case.
Option Compare Text

Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions


''' <summary>
''' Name, Kind and CodeModuleName are assigned here but declared in CProcDeclare.
''' </summary>
Friend Class CProcedure
    Inherits CProcDeclare

    ''' <summary>
    ''' Statements before the declaration, stored normalized: blank ones as "", Enum/Type start and
    ''' end lines trimmed, their members re-indented by one TabWidth, and other lines as
    ''' right-trimmed little forms.
    ''' </summary>
    Public ReadOnly Header As List(Of String)
    ''' <summary>
    ''' Trimmed little form of the first statement that matches ProcDeclareRegex; "" when no
    ''' statement matched.
    ''' </summary>
    Public ReadOnly Deffention As String
    ''' <summary>
    ''' Full text of each body statement, which Indent overwrites with the indented and numbered
    ''' line that GetProcedureText emits. Index i in all three body lists names the same statement,
    ''' because Add inserts into or appends to all three together.
    ''' </summary>
    Private _BodyStatements As List(Of String)
    ''' <summary>
    ''' Little form of each body statement; Indent builds output lines from these.
    ''' </summary>
    Private _BodyLittleStatements As List(Of String)
    ''' <summary>
    ''' Tiny form of each body statement; Indent classifies statements by this form only.
    ''' </summary>
    Private _BodyTinyStatements As List(Of String)
    ''' <summary>
    ''' Trimmed tiny form of the first End Sub/Function/Property after the declaration; "" when none
    ''' was found.
    ''' </summary>
    Public ReadOnly Ender As String
    Public ReadOnly Footer As List(Of String)
    Public ReadOnly MainKind As EMainKind
    ''' <summary>
    ''' Physical line count of the whole procedure text, as counted by GetLinesCount.
    ''' </summary>
    Public ReadOnly ProcCountLines As Integer
    ''' <summary>
    ''' Physical lines from the start of the text through the declaration, inclusive. Example: two
    ''' one-line header statements and a one-line declaration give 3.
    ''' </summary>
    Public ReadOnly ProcBodyLineRelatie As Integer
    ''' <summary>
    ''' Counts statements, not physical lines: 1 for the End line plus one for each footer
    ''' statement.
    ''' </summary>
    Public ReadOnly EnderAndFooterLines As Integer
    ''' <summary>
    ''' Spaces per indent level, clamped to the range 1 to 6.
    ''' </summary>
    Private ReadOnly TabWidth As Byte
    ''' <summary>
    ''' Base indent level for body statements, in tab stops; Indent recomputes it before use.
    ''' </summary>
    Private StartTaps As Byte
    Private ReadOnly OriginalText As String
    Private Statements As List(Of String)


    Public Sub New(vCodeModuleName As String, ProcedureText As String)
        Try
            Me.CodeModuleName = If(vCodeModuleName, "")
            ' Empty text returns here, leaving Header, Footer, Statements and the body lists as
            ' Nothing. Indent and both *Changed properties test OriginalText first, so they return
            ' before reaching those lists.
            If String.IsNullOrEmpty(ProcedureText) Then Exit Sub
            Me.OriginalText = ProcedureText
            Me.Statements = CStatment.GetStatements(ProcedureText)
            ProcCountLines = GetLinesCount(ProcedureText)
            Me.Header = New List(Of String)
            Me.Footer = New List(Of String)
            Me._BodyStatements = New List(Of String)
            Me._BodyLittleStatements = New List(Of String)
            Me._BodyTinyStatements = New List(Of String)

            ' Clamp example: a setting of 0 gives 1, 8 gives 6, and 4 stays 4.
            If My.Settings.TabWidth <= 1 Then
                Me.TabWidth = 1
            ElseIf My.Settings.TabWidth >= 6 Then
                Me.TabWidth = 6
            Else
                Me.TabWidth = My.Settings.TabWidth
            End If

            ' Initial value only; Indent replaces it with a rule that also depends on line
            ' numbering.
            If Statements.Count > 90 OrElse TabWidth < 3 Then
                Me.StartTaps = 1
            Else
                Me.StartTaps = 2
            End If


            ' The loop runs a three-state machine: header until the declaration, procedure until
            ' the End line, and footer (both flags False) for everything after that.
            Dim InHeader = True
            Dim InProcedure = False
            Dim EnumOrTypeInHeader = False
            For Each Statment In Statements
                Dim LittleStatement = CStatment.GetLittleStatement(Statment)
                Dim TinyStatment = CStatment.GetTinyStatment(LittleStatement)
                If InHeader Then
                    ' Counting happens before the declaration test, so the declaration's own
                    ' physical lines are included in ProcBodyLineRelatie.
                    Me.ProcBodyLineRelatie += GetLinesCount(Statment)
                    Dim ProcMatch As Match = CStatment.ProcDeclareRegex.Match(TinyStatment)
                    If ProcMatch.Success Then
                        Deffention = Trim(LittleStatement)
                        Name = ProcMatch.Groups("Name").Value
                        Dim sMainKind = ProcMatch.Groups("MainKind").Value
                        Select Case LCase(sMainKind)
                            Case "sub"
                                Me.MainKind = EMainKind.Sub
                                Me.Kind = EKind.Sub
                            Case "function"
                                Me.MainKind = EMainKind.Function
                                Me.Kind = EKind.Function
                            Case "property"
                                MainKind = EMainKind.Property
                                Dim sKind As String = If(ProcMatch.Groups("SubKind")?.Value, "")
                                Select Case LCase(sKind)
                                    Case "let"
                                        Kind = EKind.PropertyLet
                                    Case "set"
                                        Kind = EKind.PropertySet
                                    Case "get"
                                        Kind = EKind.PropertyGet
                                    Case Else
                                        ' An unknown property kind leaves Kind unchanged; Stop
                                        ' breaks into the debugger only when ErrMsg returns True.
                                        If ErrMsg(String.Format("Can't Cast {0} to EKind", sKind), False, "", False) Then Stop
                                End Select

                            Case Else
                                If ErrMsg(String.Format("Can't Cast {0} to EMainKind", sMainKind), False, "", False) Then Stop
                        End Select
                        ' From here on, statements go to the body until IsProcedureEnd matches.
                        InHeader = False
                        InProcedure = True
                        Continue For
                    ElseIf String.IsNullOrWhiteSpace(TinyStatment) Then
                        Me.Header.Add("")
                        Continue For
                    ElseIf CStatment.EnumOrTypeDef.IsMatch(TinyStatment) Then
                        Me.Header.Add(TinyStatment.Trim())
                        EnumOrTypeInHeader = True
                        Continue For
                    ElseIf CStatment.EnumOrTypeEnd.IsMatch(TinyStatment) Then
                        Me.Header.Add(TinyStatment.Trim())
                        EnumOrTypeInHeader = False
                        Continue For
                    ElseIf EnumOrTypeInHeader Then
                        Me.Header.Add(Space(TabWidth) & TinyStatment.Trim())
                        Continue For
                    Else
                        Me.Header.Add(LittleStatement.TrimEnd())
                        Continue For
                    End If

                ElseIf InProcedure Then

                    ' Only the first matching End line becomes Ender; any later ones fall into
                    ' Footer.
                    If IsProcedureEnd(TinyStatment) Then
                        Me.Ender = Trim(TinyStatment)
                        Me.EnderAndFooterLines += 1
                        InProcedure = False
                        Continue For
                    Else
                        Add(Statment, LittleStatement, TinyStatment, False)
                        Continue For
                    End If

                Else
                    ' Footer statements are trimmed on both sides, so HeaderFooterChanged compares
                    ' them as trimmed text.
                    Me.Footer.Add(Trim(Statment))
                    Me.EnderAndFooterLines += 1
                    Continue For
                End If

            Next Statment

            ' Nothing becomes "" so that later comparisons, IsNullOrWhiteSpace checks and Join
            ' calls work on strings.
            If Name Is Nothing Then Name = ""
            If Deffention Is Nothing Then Deffention = ""
            If Ender Is Nothing Then Ender = ""

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

    Public ReadOnly Property HeaderFooterChanged As Boolean
        Get
            Try

                ' Checks the parts in order: header, declaration, End line, footer. Each part must
                ' match its position in Statements.
                If String.IsNullOrWhiteSpace(Me.OriginalText) Then Return False
                If Me.Statements Is Nothing Then Return False

                ' Header(i) is compared with the right-trimmed Statements(i). Header members of
                ' Enum/Type blocks were re-indented, so a member indented differently from
                ' TabWidth reports a change.
                For Index = 0 To Me.Header.Count - 1
                    If Me.Statements(Index).TrimEnd = Me.Header(Index) Then Continue For
                    Return True
                Next Index

                ' The declaration must sit right after the header. Example: with 2 header lines,
                ' Statements(2) must equal Deffention.
                If Me.Statements.Count <= Me.Header.Count OrElse
                    Me.Statements(Me.Header.Count) <> Deffention Then
                    Return True
                End If

                ' The End line must sit just before the footer. Example: 10 statements and 1
                ' footer line puts Ender at index 8.
                If Me.Statements.Count <= Me.Footer.Count OrElse
                    Me.Statements(Me.Statements.Count - Me.Footer.Count - 1) <> Ender Then
                    Return True
                End If

                ' Footer lines are compared from the last one backward, aligned to the end of
                ' Statements.
                For Index = 1 To Me.Footer.Count
                    If Me.Statements(Me.Statements.Count - Index) = Me.Footer(Me.Footer.Count - Index) Then Continue For
                    Return True
                Next Index

                Return False

            Catch ex As Exception
                If ErrMsg(ex) Then Stop
                ' An exception counts as a change, so callers take the rewrite path.
                Return True
            End Try

        End Get
    End Property

    Public ReadOnly Property ProcedureChanged As Boolean
        Get
            Try

                If String.IsNullOrWhiteSpace(Me.OriginalText) Then Return False
                If Me.HeaderFooterChanged Then Return True

                ' The expected count is header + declaration + body + End + footer. Example: 1
                ' header line, 5 body lines and no footer give 8.
                If Me.Statements.Count <> Me.BodyLinesCount + Me.Header.Count + 2 + Me.Footer.Count Then Return True

                For index = 0 To Me.BodyLinesCount - 1
                    ' Body line i came from Statements(Header.Count + 1 + i), which skips the
                    ' header and the declaration.
                    Dim OriginalProcedureString As String = Me.Statements(Me.Header.Count + 1 + index).TrimEnd
                    Dim FixedProcedureString As String = Me(index).TrimEnd
                    ' Removing the space before "(" makes "Call Foo (1)" and "Call Foo(1)" compare
                    ' equal, so that difference alone never counts as a change.
                    OriginalProcedureString = Replace(OriginalProcedureString, " (", "(")
                    FixedProcedureString = Replace(FixedProcedureString, " (", "(")
                    If OriginalProcedureString = FixedProcedureString Then Continue For
                    Return True
                Next index

                Return False

            Catch ex As Exception
                If ErrMsg(ex) Then Stop
                Return True
            End Try

        End Get
    End Property

    Private Function GetLinesCount(Text As String) As Integer
        Try
            ' The result is the number of LinesSplitRegex matches plus 1, so n line breaks give n
            ' + 1. Blank text and text with no break give 1.
            If String.IsNullOrWhiteSpace(Text) Then Return 1
            Dim LineBreaks As MatchCollection = CStatment.LinesSplitRegex.Matches(Text)
            If LineBreaks Is Nothing OrElse LineBreaks.Count = 0 Then Return 1

            Return LineBreaks.Count + 1
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return 1
    End Function

    Public Shared Function FixInLineEnd(ProcedureText As String) As String
        ' Moves an End that follows a colon onto its own indented line. Example: "Beep: End"
        ' becomes "Beep", a new line, then "   End ". The character before the colon must not be a
        ' space, colon or digit, so a numeric label like "10: End" at the start of a line is left
        ' alone.
        Static InLineEndRegex As New Regex("([^\s:0-9] *\d*) *: *End\b", RegexOptions.IgnoreCase)
        If InLineEndRegex.IsMatch(ProcedureText) Then
            Return InLineEndRegex.Replace(ProcedureText, "$1" & vbNewLine & "   End ")
        End If

        Return ProcedureText
    End Function

    Private Function IsProcedureEnd(TinyStatement As String) As Boolean
        Try
            If String.IsNullOrEmpty(TinyStatement) Then Return False
            ' Matches the tiny form starting with End Sub, End Function or End Property in any
            ' case. "End If" and "End Select" do not match.
            Static EndSubRegex As New Regex("^ *End +(Sub|Function|Property)\b",
                                             RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Return EndSubRegex.IsMatch(TinyStatement)
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return False
    End Function

    Public Sub Add(sStatement As String, Optional sLittleStatement As String = "", Optional sTinyStatement As String = "", Optional OnTop As Boolean = False)
        Try
            ' Fills in missing forms: little from full, then tiny from little. If only a tiny form
            ' is given, it also serves as the little form. Example: Add("ErrorHandler:") derives
            ' both other forms.
            If String.IsNullOrEmpty(sLittleStatement) AndAlso Not String.IsNullOrEmpty(sStatement) Then sLittleStatement = CStatment.GetLittleStatement(sStatement)
            If String.IsNullOrEmpty(sTinyStatement) AndAlso Not String.IsNullOrEmpty(sLittleStatement) Then sTinyStatement = CStatment.GetTinyStatment(sLittleStatement)
            If String.IsNullOrEmpty(sLittleStatement) AndAlso Not String.IsNullOrEmpty(sTinyStatement) Then sLittleStatement = sTinyStatement
            ' OnTop inserts at index 0 of all three lists, which shifts every existing index by
            ' one.
            If OnTop Then
                Me._BodyStatements.Insert(0, sStatement)
                Me._BodyLittleStatements.Insert(0, sLittleStatement)
                Me._BodyTinyStatements.Insert(0, sTinyStatement)
            Else
                Me._BodyStatements.Add(sStatement)
                Me._BodyLittleStatements.Add(sLittleStatement)
                Me._BodyTinyStatements.Add(sTinyStatement)
            End If

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

    ''' <summary>
    ''' Default property, so Me(i) reads or writes the full form of body statement i.
    ''' </summary>
    Default Public Property BodyStatement(Index As Integer) As String
        Get
            Return Me._BodyStatements(Index)
        End Get
        Set(value As String)
            Me._BodyStatements(Index) = value
        End Set
    End Property

    Public ReadOnly Property BodyStatements As IEnumerable(Of String)
        Get
            Return Me._BodyStatements
        End Get
    End Property

    Public Property BodyLittleStatement(Index As Integer) As String
        Get
            Return Me._BodyLittleStatements(Index)
        End Get
        Set(value As String)
            Me._BodyLittleStatements(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Same name as the indexed property above; the overload without an index returns the whole
    ''' little-form list.
    ''' </summary>
    Public ReadOnly Property BodyLittleStatement As IEnumerable(Of String)
        Get
            Return Me._BodyLittleStatements
        End Get
    End Property

    Public ReadOnly Property BodyTinyStatement As IEnumerable(Of String)
        Get
            Return Me._BodyTinyStatements
        End Get
    End Property
    Public ReadOnly Property BodyTinyStatement(Index As Integer) As String
        Get
            Return Me._BodyTinyStatements(Index)
        End Get
    End Property

    ''' <summary>
    ''' Counted from the little-form list; Add keeps all three lists the same length.
    ''' </summary>
    Public ReadOnly Property BodyLinesCount As Integer
        Get
            Return Me._BodyLittleStatements.Count
        End Get
    End Property

    ''' <summary>
    ''' A statement matches if either its full form or its tiny form starts with Text. The tiny form
    ''' matters after Indent has prefixed the full form with spaces or a line number. Returns -1
    ''' when nothing matches and 0 if an exception is caught.
    ''' </summary>
    Public Function IndexOfStartsWith(Text As String, Optional StartIndex As Integer = 0) As Integer
        Try
            If StartIndex < 0 Then StartIndex = 0
            For index = StartIndex To Me._BodyTinyStatements.Count - 1
                If Me._BodyStatements(index).StartsWith(Text) OrElse Me._BodyTinyStatements(index).StartsWith(Text) Then Return index
            Next
            Return -1
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds the text in source order: header, declaration, body full forms, End line, footer,
    ''' joined with vbNewLine.
    ''' </summary>
    Public Function GetProcedureText() As String
        Try
            Dim ProcedureStatements As New List(Of String)
            ProcedureStatements.AddRange(Me.Header)
            ProcedureStatements.Add(Me.Deffention)
            ProcedureStatements.AddRange(Me._BodyStatements)
            ProcedureStatements.Add(Me.Ender)
            ProcedureStatements.AddRange(Me.Footer)
            Return Join(ProcedureStatements.ToArray(), vbNewLine)

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return ""

    End Function

    Friend Function BodyText() As String
        Try
            Return Join(Me._BodyStatements.ToArray, vbNewLine)

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns OriginalText unchanged whenever parsing was incomplete, a numeric GoTo exists, or an
    ''' exception occurs. Otherwise it re-indents every body line, numbers it according to the
    ''' settings, optionally adds an error handler, and returns the rebuilt text.
    ''' </summary>
    Public Function Indent(Optional AddErrorHander As TriState = TriState.UseDefault, Optional AddLinesNumbers As EAdd = EAdd.UseDefault) As String
        Try
            If AddErrorHander = TriState.UseDefault Then AddErrorHander = If(My.Settings.AddErrorsHandlers, TriState.True, TriState.False)
            Dim AddLineNumbers As TriState = TriState.UseDefault
            Select Case AddLinesNumbers
                Case EAdd.True
                    AddLineNumbers = TriState.True
                Case EAdd.False
                    AddLineNumbers = TriState.False

                Case EAdd.UseDefault
                    AddLineNumbers = If(My.Settings.AddLinesNumbers, TriState.True, TriState.False)

                ' For any other EAdd value, numbering stays on only if some line of the original
                ' starts with digits followed by a colon or whitespace, as in "10 x = 1".
                Case Else
                    Static IsLineNumberedRegex As New Regex("^\s*\d+(\:|\s)", RegexOptions.Multiline)
                    AddLineNumbers = If(IsLineNumberedRegex.IsMatch(Me.OriginalText), TriState.True, TriState.False)

            End Select

            If String.IsNullOrWhiteSpace(Me.OriginalText) Then Return Me.OriginalText

            ' StartTaps is 2 only when all three hold: at least 90 statements, TabWidth of 3 or
            ' more, and line numbering on.
            If Me.Statements.Count < 90 OrElse
                TabWidth < 3 OrElse
                AddLineNumbers <> TriState.True Then
                StartTaps = 1
            Else
                StartTaps = 2
            End If

            ' When nothing was recognized as a procedure, every statement is trimmed in place in
            ' Statements and the joined result is returned.
            If String.IsNullOrWhiteSpace(Name) AndAlso
                String.IsNullOrWhiteSpace(Deffention) AndAlso
               String.IsNullOrWhiteSpace(Ender) AndAlso
               MainKind = EMainKind.NotSet Then
                For index = 0 To Me.Statements.Count - 1
                    Me.Statements(index) = Me.Statements(index)?.Trim
                Next
                Return Join(Me.Statements.ToArray(), vbNewLine)
            End If

            ' A partly recognized procedure is returned untouched.
            If String.IsNullOrWhiteSpace(Name) OrElse
               String.IsNullOrWhiteSpace(Deffention) OrElse
               MainKind = EMainKind.NotSet Then
                Return Me.OriginalText
            End If

            ' Indent renumbers body lines from 1, so a GoTo to a numeric line could lose its
            ' target; such text is returned unchanged.
            Static GotoLineNumberRegex As New Regex("\bGoTo [1-9]\d*", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If GotoLineNumberRegex.IsMatch(Me.OriginalText) Then Return Me.OriginalText


            ' Without the Multiline option, ^ anchors only at the very start of OriginalText, so
            ' only a leading On Error GoTo supplies the label.
            Dim EHlabel = Regex.Match(Me.OriginalText, "^\d*(:| ) *On Error GoTo (?<EH>\w+)")
            Dim CurrentErrorHandler As String = ""
            If EHlabel IsNot Nothing AndAlso EHlabel.Success Then
                If EHlabel.Groups("EH") IsNot Nothing Then
                    If Not String.IsNullOrEmpty(EHlabel.Groups("EH").Value) Then CurrentErrorHandler = EHlabel.Groups("EH").Value
                End If
            End If

            ' Both a missing label and the short label EH become "ErrorHandler".
            If String.IsNullOrWhiteSpace(CurrentErrorHandler) OrElse CurrentErrorHandler = "EH" Then
                CurrentErrorHandler = "ErrorHandler"
            End If

            If String.IsNullOrWhiteSpace(Name) OrElse MainKind = EMainKind.NotSet Then
                If ErrMsg("MainKind = EMainKind.NotSet", False, "", False) Then Stop
                Return OriginalText
            End If

            ' Stays True when the body is empty or holds only blank and comment statements.
            Dim NoErrorHandler As Boolean = True
            For Each TinyStat In Me.BodyTinyStatement

                If String.IsNullOrWhiteSpace(TinyStat) Then Continue For
                If IsTinyComment(TinyStat) Then Continue For
                NoErrorHandler = False
                Exit For
            Next TinyStat

            ' No handler is added to an empty body, or when the text already has "On Error " or
            ' one of the opt-out comments. Contains is case-sensitive here.
            If NoErrorHandler OrElse
                Me.OriginalText.Contains("On Error ") OrElse
               Me.OriginalText.Contains("'No Error Handler") OrElse
               Me.OriginalText.Contains("'NEH") Then AddErrorHander = TriState.False

            ' An error handler needs the End line to close the procedure, so without one no
            ' handler is added.
            If String.IsNullOrWhiteSpace(Ender) Then AddErrorHander = TriState.False

            ' Builds VBA source text. Example: for module Module1 and procedure Foo it yields
            ' "Error in: Module1.Foo." & Erl & vbNewLine & Err.Description.
            Dim TextErrorMsg = """Error in: " & CodeModuleName & "." & Name & "."" & Erl & vbNewLine & Err.Description"
            ' MainKind's name gives "Exit Sub", "Exit Function" or "Exit Property".
            Dim TinyExitSubStatement As String = "Exit " & MainKind.ToString()
            Dim LittleExitSubStatement As String = Space(TabWidth * StartTaps) & TinyExitSubStatement

            Dim TinyMsgBoxStatement As String = "MsgBox " & TextErrorMsg
            Dim LittleMsgBoxStatement As String = Space(TabWidth * StartTaps) & TinyMsgBoxStatement

            Dim TinyDebugPrintStatement = "Debug.Print " & TextErrorMsg
            Dim LittleDebugPrintStatement = Space(TabWidth * StartTaps) & TinyDebugPrintStatement


            '##################################
            Dim LineNumber As Integer = 1
            ' LineNumber is the next number to assign. Numbers advance only for statements that
            ' receive one, so blank lines and comments consume none.
            Dim OnErrorGoTo As String = "On Error GoTo " & CurrentErrorHandler
            ' NewCurrentTaps is the indent level for the statements that follow; block openers
            ' raise it and block closers lower it.
            Dim NewCurrentTaps As Integer = Me.StartTaps
            Dim FoundMsgBox As Boolean = False
            Dim FoundDebugPrint As Boolean = False
            Dim AssertFalse As Boolean = False

            For index = 0 To Me.BodyLinesCount - 1
                Dim TinyStatement As String = Me.BodyTinyStatement(index)
                If String.IsNullOrWhiteSpace(TinyStatement) Then TinyStatement = ""

                'Changing 'NEH to  'No Error Handler
                Select Case TinyStatement
                    ' These aliases change only the local tiny form used for classification. The
                    ' output text still comes from BodyLittleStatement.
                    Case "'NEH"
                        TinyStatement = "'No Error Handler"
                    Case "On Error GoTo EH"
                        TinyStatement = "On Error GoTo ErrorHandler"
                    Case "EH:"
                        TinyStatement = "ErrorHandler:"
                End Select


                Dim sMainKeyWord As String = GetMainKeyword(TinyStatement)
                If sMainKeyWord Is Nothing Then sMainKeyWord = ""
                Dim CurrentTaps As Integer = 0
                Dim LineThisLine As Integer = 0

                Select Case sMainKeyWord
                    ' GetMainKeyword returns "" for statements it cannot parse. Those are indented
                    ' and numbered like ordinary code, while truly blank lines get neither.
                    Case ""
                        If String.IsNullOrWhiteSpace(TinyStatement) Then
                            CurrentTaps = 0
                            LineThisLine = 0
                        Else
                            CurrentTaps = NewCurrentTaps
                            LineThisLine = LineNumber
                            LineNumber += 1
                        End If
                    ' The handler label goes to column 0 without a number.
                    Case CurrentErrorHandler & ":"
                        CurrentTaps = 0
                        LineThisLine = 0
                    Case "'", "Rem", "#"
                        CurrentTaps = NewCurrentTaps
                        LineThisLine = 0
                    ' Declarations, Exit and On Error receive a number only when AddColons is set.
                    Case "Dim", "Static", "Exit", "On Error"
                        CurrentTaps = NewCurrentTaps
                        If My.Settings.AddColons Then
                            LineThisLine = LineNumber
                            LineNumber += 1
                        Else
                            LineThisLine = 0
                        End If

                    Case "Set"
                        CurrentTaps = NewCurrentTaps
                        LineThisLine = LineNumber
                        LineNumber += 1

                        ' An OpenRecordset call without a dbOpen option gets dbOpenDynaset added.
                        ' Example: "Set rs = db.OpenRecordset(sSQL)" becomes "Set rs =
                        ' db.OpenRecordset(sSQL, dbOpenDynaset)".
                        Static SetRsDoOpenRecordsetRegex As New Regex("^Set (?<rs>\w+) = (?<db>\w+)\.OpenRecordset\((?<SQL>.*?)(, (?<Option>dbOpen\w+))?\) *$", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
                        Dim SetRsDoOpenRecordsetMatch As Match = SetRsDoOpenRecordsetRegex.Match(TinyStatement)
                        If SetRsDoOpenRecordsetMatch IsNot Nothing AndAlso SetRsDoOpenRecordsetMatch.Success Then
                            If SetRsDoOpenRecordsetMatch.Groups("Option") Is Nothing OrElse Len(SetRsDoOpenRecordsetMatch.Groups("Option").Value) = 0 Then
                                Me.BodyLittleStatement(index) = SetRsDoOpenRecordsetRegex.Replace(TinyStatement, "Set ${rs} = ${db}.OpenRecordset(${SQL}, dbOpenDynaset)")
                            End If
                        End If

                    Case "MsgBox"
                        ' An existing error MsgBox is replaced by the regenerated one, which
                        ' carries its own indentation. FoundMsgBox then stops a second one from
                        ' being appended.
                        If TinyStatement.Contains("""Error in:") Then
                            CurrentTaps = 0
                            LineThisLine = 0
                            Me.BodyLittleStatement(index) = LittleMsgBoxStatement
                            FoundMsgBox = True
                        Else
                            CurrentTaps = NewCurrentTaps
                            LineThisLine = LineNumber
                            LineNumber += 1
                        End If

                    Case "Print"
                        ' Debug.Print is classified as "Print" because GetMainKeyword skips the
                        ' Debug. qualifier; other Print lines follow the AddColons rule.
                        If TinyStatement.StartsWith("Debug.Print ""Error in:") OrElse
                            TinyStatement.StartsWith("Debug.Print (""Error in:") Then
                            CurrentTaps = 0
                            LineThisLine = 0
                            Me.BodyLittleStatement(index) = LittleDebugPrintStatement
                            FoundDebugPrint = True
                        Else
                            CurrentTaps = NewCurrentTaps
                            If My.Settings.AddColons Then
                                LineThisLine = LineNumber
                                LineNumber += 1
                            Else
                                LineThisLine = 0
                            End If

                        End If
                    Case "Assert"
                        CurrentTaps = NewCurrentTaps
                        LineThisLine = 0
                        ' Any Debug.Assert sets AssertFalse, which suppresses the Assert added for
                        ' an existing handler label.
                        AssertFalse = True


                    Case "End If", "End Select", "End With", "Next", "Loop", "Wend"
                        ' A closer moves out one level before it is written, but never below
                        ' StartTaps.
                        If NewCurrentTaps > Me.StartTaps Then NewCurrentTaps -= 1
                        CurrentTaps = NewCurrentTaps
                        If My.Settings.AddColons Then
                            LineThisLine = LineNumber
                            LineNumber += 1
                        Else
                            LineThisLine = 0
                        End If

                    Case "Case"
                        ' Case lines sit one level out from the block contents and are never
                        ' numbered.
                        CurrentTaps = NewCurrentTaps - 1
                        LineThisLine = 0

                    Case "Else", "ElseIf"
                        ' Else and ElseIf line up with their If, one level out.
                        CurrentTaps = NewCurrentTaps - 1
                        If My.Settings.AddColons Then
                            LineThisLine = LineNumber
                            LineNumber += 1
                        Else
                            LineThisLine = 0
                        End If

                    ' An opener is written at the current level, then raises the level for the
                    ' lines inside the block.
                    Case "Do", "Select", "For", "With", "While"
                        CurrentTaps = NewCurrentTaps
                        If My.Settings.AddColons Then
                            LineThisLine = LineNumber
                            LineNumber += 1
                        Else
                            LineThisLine = 0
                        End If
                        NewCurrentTaps += 1

                    Case "LogMessage"
                        ' LogMessage lines always go to a fixed 7 indent levels, whatever the
                        ' nesting.
                        CurrentTaps = 7
                        LineThisLine = 0


                    Case "End Sub", "End Function", "End Property", "Private", "Public", "Friend", "Sub", "Function", "Property"
                        ' A procedure declaration or End inside the body is reported, and
                        ' numbering restarts at 1.
                        If ErrMsg("Mixed Procedures", False, "", False) Then Stop
                        CurrentTaps = 0
                        LineThisLine = 0
                        LineNumber = 1


                    Case ":"
                        ' Lone labels go to column 0 without a number.
                        CurrentTaps = 0
                        LineThisLine = 0

                    ' A block If (Then ends the line) raises the level. A single-line If comes
                    ' back as "If" and falls to Case Else.
                    Case "If Then"
                        CurrentTaps = NewCurrentTaps
                        LineThisLine = LineNumber
                        NewCurrentTaps += 1
                        LineNumber += 1

                    Case Else
                        CurrentTaps = NewCurrentTaps
                        LineThisLine = LineNumber
                        LineNumber += 1

                End Select

                If CurrentTaps <> -1 OrElse String.IsNullOrWhiteSpace(TinyStatement) Then
                    ' The full form becomes the prefix from PreSpaces plus the little form.
                    Me(index) = PreSpaces(CurrentTaps, LineThisLine, AddLineNumbers) & Me.BodyLittleStatement(index)
                End If

                Static SplitRegex As New Regex("_\r\n? *")
                ' Each continuation line after "_" is re-indented one level deeper than its
                ' statement, without a number.
                Me(index) = SplitRegex.Replace(Me(index), "_" & vbNewLine & PreSpaces(CurrentTaps + 1, 0))

            Next index

            If AddErrorHander <> TriState.False Then
                ' The On Error line goes at index 0. Its tiny form is left empty so that Add
                ' derives it from the little form.
                Add(PreSpaces(StartTaps) & OnErrorGoTo, OnErrorGoTo, "", True)
                ' Without an existing label, a complete tail is appended: Exit if missing, label,
                ' Debug.Print, Debug.Assert False and MsgBox.
                If IndexOfStartsWith(CurrentErrorHandler & ":") < 0 Then
                    Dim FoundExit = False
                    ' The backward scan finds the last statement that is neither blank nor a
                    ' comment, and Exit is skipped if that statement is already the matching Exit.
                    ' Trailing comments or blank lines are reported as they are passed.
                    For index = _BodyTinyStatements.Count - 1 To 0 Step -1
                        Dim TinyStat = _BodyTinyStatements(index)
                        If TinyStat = "" OrElse IsTinyComment(TinyStat) Then
                            If ErrMsg("Comment at End") Then Stop
                            Continue For
                        End If
                        If TinyStat <> TinyExitSubStatement Then Exit For
                        FoundExit = True
                        Exit For
                    Next index

                    If Not FoundExit Then Add(LittleExitSubStatement, "", TinyExitSubStatement)
                    Add(CurrentErrorHandler & ":")
                    Add(LittleDebugPrintStatement, "", TinyDebugPrintStatement)
                    Add(Space(TabWidth * StartTaps) & "Debug.Assert False")
                    Add(LittleMsgBoxStatement, "", TinyMsgBoxStatement)
                Else
                    ' With a label present, only the pieces not seen during the loop are appended
                    ' after the existing body.
                    If Not FoundDebugPrint Then Add(LittleDebugPrintStatement, TinyDebugPrintStatement)
                    If Not AssertFalse Then
                        Add(Space(TabWidth * StartTaps) & "Debug.Assert (False)", "Debug.Assert (False)")
                    End If
                    If Not FoundMsgBox Then Add(LittleMsgBoxStatement, "", TinyMsgBoxStatement)
                End If
            End If
            Return GetProcedureText()

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return Me.OriginalText
    End Function

    Private Function GetMainKeyword(TinyStatement As String) As String
        Try
            If String.IsNullOrEmpty(TinyStatement) Then Return ""
            Dim RegexOpt = CStatment.GetRegexOpt(RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)


            ' A lone label such as "Done:" or "Done: ' note" maps to ":".
            Static LoneColonRegex As New Regex("^\w+: *('.*|Rem\b.*)?$")
            If LoneColonRegex.IsMatch(TinyStatement) Then
                Return ":"
            End If

            Dim ind As Integer
            ' The body of an If decides the result. If nothing follows Then, or only a comment
            ' does, the result is "If Then" (block); otherwise it is "If".
            If TinyStatement.StartsWith("If ") Then
                ind = CStatment.FindCommentStart(TinyStatement)
                If ind = -1 Then
                    If Not TinyStatement.EndsWith(" Then") Then Return "If"
                    Return "If Then"
                ElseIf ind > 0 AndAlso Left(TinyStatement, ind - 1).EndsWith(" Then") Then
                    Return "If Then"
                End If
            End If

            ' The whole statement is replaced by the KeyWord group. A leading Call and dotted
            ' qualifiers are skipped, and End or On stay attached. Examples: "Debug.Print x" gives
            ' "Print", "End If" gives "End If", "On Error Resume Next" gives "On Error", and "x =
            ' 1" gives "x". A statement with no keyword match gives "".
            Static MainKeywordRegex As New Regex("^(?<Call>Call )?\.?([_A-Za-z]\w*\.)*(?<KeyWord>REM\b|\#|'|(End |On )?[_A-Za-z]\w*)?.*$", RegexOpt)
            Dim MainKeyword = MainKeywordRegex.Replace(TinyStatement, "${KeyWord}", RegexOpt)
            If MainKeyword Is Nothing Then MainKeyword = ""
            Return MainKeyword

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' True for text starting with ' or with Rem that is followed by the end of the text or a
    ''' non-identifier character. Example: "Rem x" is a comment, "Remove x" is not. StartsWith is
    ''' case-sensitive, so only the spelling Rem is checked.
    ''' </summary>
    Private Function IsTinyComment(TinyStatement As String) As Boolean
        Try
            If String.IsNullOrEmpty(TinyStatement) Then Return False
            If TinyStatement.StartsWith("'") Then Return True
            If TinyStatement.StartsWith("Rem") Then
                If TinyStatement.Length = 3 Then Return True
                Select Case TinyStatement.Chars(3)
                    Case "a"c To "z"c,
                         "A"c To "Z"c,
                         "0"c To "9"c,
                         "_"c
                        Return False
                    Case Else
                        Return True
                End Select


            End If
            Return False
        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds the prefix for a body line: either a line number padded out to the indent column, or
    ''' plain indent spaces.
    ''' </summary>
    Private Function PreSpaces(CurrentPreCodeTabs As Integer,
                                      Optional CurrentLineNumber As Integer = 0,
                                      Optional AddLinesNumbers As TriState = TriState.UseDefault) As String

        Try
            If AddLinesNumbers = TriState.UseDefault Then AddLinesNumbers = If(My.Settings.AddLinesNumbers, TriState.True, TriState.False)
            ' With numbering off, the number becomes -1, so only spaces are returned.
            If AddLinesNumbers = TriState.False Then CurrentLineNumber = -1
            If CurrentPreCodeTabs < 0 Then CurrentPreCodeTabs = 0
            If CurrentLineNumber > 0 Then
                Dim sLineNumber As String = Trim(CStr(CurrentLineNumber)) & If(My.Settings.AddColons, ":", "")
                Return sLineNumber & Space(Math.Max(1, (Me.TabWidth * CurrentPreCodeTabs) - Len(sLineNumber)))
            End If
            Return Space(CurrentPreCodeTabs * Me.TabWidth)


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try
        Return Nothing
    End Function

End Class
