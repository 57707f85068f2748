' Shared helpers that turn raw VBA source lines into normalized statements. They split text into
' lines and join " _" continuations back into one statement, find where a comment starts, and
' strip leading line numbers, colons and extra spaces. Regexes are built either once in the shared
' constructor or lazily in Static locals on first use. Each regex gets RegexOptions.Compiled when
' the CompileRegex setting is on. GetStatements relies on LinesSplitRegex and on IsContinuation,
' which in turn relies on FindCommentStart.
Option Compare Text
Option Explicit On
Imports System.Text.RegularExpressions
<System.Runtime.InteropServices.ComVisible(False)>
Class CStatment

    ''' <summary>
    ''' Parses a procedure header into Modifire, Static, MainKind, SubKind and Name groups; "Private
    ''' Property Get Foo" gives Private, Property, Get and Foo. IgnorePatternWhitespace makes the
    ''' pattern's own layout insignificant, so only \s and \s* match real whitespace.
    ''' </summary>
    Friend Shared ReadOnly ProcDeclareRegex As Regex
    Shared Sub New()
        Try
            Dim RegexOpt As RegexOptions = GetRegexOpt(RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture Or RegexOptions.IgnorePatternWhitespace)

            ProcDeclareRegex = New Regex(
                "^
                (?<Modifire>Public\b|Private\b|Friend\b)?\s*
                (?<Static>Static\b)?\s*
                (?<MainKind>Sub|Function|Property)\s
                (?<SubKind>Get\b|Let\b|Set\b)?\s*
                (?<Name>([_A-Za-z][_A-Za-z0-9]*|\[[^\]]+\]))", RegexOpt)

            ''https://docs.microsoft.com/en-us/dotnet/visual-basic/language-reference/modifiers/
            RegexOpt = GetRegexOpt(System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            EnumOrTypeDef = New Regex("^\s*(Public |Private |Friend |Static )*(Type|Enum)\b", RegexOpt)
            EnumOrTypeEnd = New Regex("^\s*End (Type|Enum)", RegexOpt)

            ' A CRLF, CR, LF or LFCR sequence each counts as a single line break.
            Dim Ropt As RegexOptions = If(My.Settings.CompileRegex, RegexOptions.Compiled, 0)
            LinesSplitRegex = New Regex("\r\n?|\n\r?", Ropt)

        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub
    ''' <summary>
    ''' Normalizes a statement in three steps: it drops the leading number and colon, joins
    ''' continuation lines, then collapses whitespace. "10: x = 1 _\r\n    + 2" becomes "x = 1 _\r\n
    ''' + 2", then "x = 1     + 2", then "x = 1 + 2".
    ''' </summary>
    Public Shared Function GetTinyStatment(ByVal LittleStatement As String) As String
        Try
            If String.IsNullOrWhiteSpace(LittleStatement) Then GetTinyStatment = "" : Exit Function
            GetTinyStatment = GetLittleStatement(LittleStatement)

            Static FixLineEndRegex As Regex
            Static RemoveSpaceRegex As Regex

            Dim Ropt As RegexOptions = If(My.Settings.CompileRegex, RegexOptions.Compiled, 0)
            If FixLineEndRegex Is Nothing Then FixLineEndRegex = New Regex("(^| )_ *\r\n?", Ropt)

            'Fix _
            '_vbcrlf
            GetTinyStatment = FixLineEndRegex.Replace(GetTinyStatment, " ")

            'Remove extra spaces
            If RemoveSpaceRegex Is Nothing Then RemoveSpaceRegex = New Regex("\s\s+", Ropt)
            ' Collapses every run of two or more whitespace characters, wherever it occurs.
            GetTinyStatment = RemoveSpaceRegex.Replace(GetTinyStatment, " ")
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes leading spaces, an optional line number and colon, and trailing whitespace; "  20 :
    ''' Foo " gives "Foo". Text labels are kept because only digits are removed.
    ''' </summary>
    Public Shared Function GetLittleStatement(ByVal Statement As String) As String
        Try
            If String.IsNullOrWhiteSpace(Statement) Then Return ""

            Static RemoveNumRegex As Regex

            Dim Ropt As RegexOptions = If(My.Settings.CompileRegex, RegexOptions.Compiled, 0)
            If RemoveNumRegex Is Nothing Then RemoveNumRegex = New Regex("^ *\d* *:? *", Ropt)
            Return RemoveNumRegex.Replace(Statement, "").TrimEnd()
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the 1-based column of the first letter after any indentation, line number and colon:
    ''' "10  x = 1" matches "10  x", which has length 5. A statement with no letter at that point,
    ''' such as one starting with an apostrophe, yields the TabWidth setting.
    ''' </summary>
    Public Shared Function CodeStartColumn(ByVal Statement As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(Statement) Then Return 0
            Static GetCodeStartRegex As Regex
            Dim Match As Match

            Dim Ropt As RegexOptions = If(My.Settings.CompileRegex, RegexOptions.Compiled, 0)
            If GetCodeStartRegex Is Nothing Then GetCodeStartRegex = New Regex("^ *\d* *:? *[A-Za-z]", Ropt)

            Match = GetCodeStartRegex.Match(Statement)

            If Not Match.Success Then Return My.Settings.TabWidth
            Return Len(Match.Value)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function

    Friend Shared ReadOnly EnumOrTypeDef As Regex
    Friend Shared ReadOnly EnumOrTypeEnd As Regex

    Friend Shared ReadOnly LinesSplitRegex As Regex

    ''' <summary>
    ''' Groups physical lines into statements. A line ending in " _" with no comment starts or
    ''' continues a group, and the next blank, final or non-continued line closes it. For example,
    ''' "a = 1 _", "  + 2", "b = 3" give "a = 1 _\r\n  + 2" and "b = 3". Breaks inside a group
    ''' become CRLF.
    ''' </summary>
    Friend Shared Function GetStatements(ByVal [Text] As String) As List(Of String)
        Try
            If String.IsNullOrWhiteSpace([Text]) Then Return New List(Of String)

            Dim RawLines() As String = LinesSplitRegex.Split([Text])
            Dim Lines As List(Of String) = New List(Of String)(RawLines.Length)


            Dim curString As String = ""

            For i = 0 To RawLines.Length - 1
                If String.IsNullOrWhiteSpace(RawLines(i)) OrElse i = RawLines.Length - 1 OrElse Not IsContinuation(RawLines(i)) Then
                    'last line
                    If String.IsNullOrWhiteSpace(curString) Then
                        Lines.Add(RawLines(i))
                    Else
                        curString &= vbCrLf & RawLines(i)
                        Lines.Add(curString)
                    End If
                    curString = ""
                    Continue For
                Else
                    If curString <> "" Then curString &= vbCrLf
                    curString &= RawLines(i)
                End If
            Next
            If curString <> "" Then Lines.Add(curString)

            Return Lines
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the 0-based index of the first apostrophe or Rem outside a string literal, or -1 if
    ''' there is none. Quotes are counted, and an even count means the match is outside a literal.
    ''' In x = "it's" 'n, the first apostrophe is skipped at count 1 and the second is returned.
    ''' </summary>
    Friend Shared Function FindCommentStart(ByVal Statement As String) As Integer
        If String.IsNullOrWhiteSpace(Statement) Then Return -1
        Dim RegexOpt As RegexOptions = GetRegexOpt(System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Static NextCommentRegex As Regex
        If NextCommentRegex Is Nothing Then NextCommentRegex = New Regex("\""|\'|\bRem\b", RegexOpt)
        Dim Mcol As MatchCollection = NextCommentRegex.Matches(Statement)
        If Mcol Is Nothing OrElse Mcol.Count = 0 Then Return -1
        Dim StrCount As Integer
        For Each M As Match In Mcol
            If M.Value = """" Then
                StrCount += 1
            ElseIf StrCount Mod 2 = 0 Then
                Return M.Index
            End If
        Next
        Return -1
    End Function

    Friend Shared Function IsContinuation(ByVal Statement As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Statement) Then Return False

            ' A comment that happens to end in " _" does not continue the line, hence the comment
            ' check that follows.
            If Not Statement.TrimEnd().EndsWith(" _") Then Return False

            Return FindCommentStart(Statement) = -1
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    Friend Shared Function GetRegexOpt(ByVal RegexOpt As System.Text.RegularExpressions.RegexOptions) As System.Text.RegularExpressions.RegexOptions
        If My.Settings.CompileRegex Then RegexOpt = RegexOpt Or Text.RegularExpressions.RegexOptions.Compiled
        Return RegexOpt
    End Function

End Class
