Imports OfficeProgrammingHelper

Public Class IndentRulesTests

    ''' <summary>
    ''' Wraps the text in a procedure named "M", using "|" as the line break both ways so that each
    ''' expectation reads as one line. The two optional arguments pass straight to
    ''' CProcedure.Indent, and their UseDefault values leave the choice to Settings.
    ''' </summary>
    Private Function Indent(Text As String, Optional AddErrorHander As TriState = TriState.UseDefault, Optional AddLinesNumbers As EAdd = EAdd.UseDefault) As String
        Return New CProcedure("M", Text.Replace("|", vbCrLf)).Indent(AddErrorHander, AddLinesNumbers).Replace(vbCrLf, "|")
    End Function

    <Fact>
    Public Sub BlocksNestCaseOutdentsAndContinuationsGoOneLevelDeeper()
        ' With the defaults, a handler is added after the header and Case lines stay at the
        ' Select's level. Only the statements under a Case are numbered, 1 and 2. The continued
        ' "b" sits one level deeper than its own line, and the handler names the procedure as
        ' "M.Name".
        Assert.Equal("Property Get Name() As String|    On Error GoTo ErrorHandler|    Select Case x|    Case 1|1       Name = ""a""|" &
                     "    Case Else|2       Name = _|            ""b""|    End Select|    Exit Property|ErrorHandler:|" &
                     "    Debug.Print ""Error in: M.Name."" & Erl & vbNewLine & Err.Description|    Debug.Assert False|" &
                     "    MsgBox ""Error in: M.Name."" & Erl & vbNewLine & Err.Description|End Property",
                     Indent("Property Get Name() As String|Select Case x|Case 1|Name = ""a""|Case Else|Name = _|""b""|End Select|End Property"))
    End Sub

    <Fact>
    Public Sub OnlyATypeOrEnumBlockInTheDeclarationsIndentsItsMembers()
        ' "Private TypeCount" begins with the text "Private Type", yet the expectation keeps it
        ' and the next line unindented, so only a real Type block may open a level.
        Assert.Equal("Private Type Point|    X As Long|End Type|Private TypeCount As Long|Private Total As Long|Sub A()|    x = 1|End Sub",
                     Indent("Private Type Point|X As Long|End Type|Private TypeCount As Long|Private Total As Long|Sub A()|x = 1|End Sub", TriState.False, EAdd.False))
    End Sub

    <Fact>
    Public Sub AnOwnErrorHandlingOrANumberedGoToKeepsTheHandlerOut()
        Assert.Equal("Sub A()|    On Error Resume Next|1   x = 1|End Sub", Indent("Sub A()|On Error Resume Next|x = 1|End Sub"))
        Assert.Equal("Sub A() 'NEH|1   x = 1|End Sub", Indent("Sub A() 'NEH|x = 1|End Sub"))
        Assert.Equal("Sub A()|10 x = 1|GoTo 10|End Sub", Indent("Sub A()|10 x = 1|GoTo 10|End Sub"))
    End Sub

    <Fact>
    Public Sub ColonsNumberDeclarationsAndBlockLinesAndIfUsedInCodeKeepsNumbersOnlyWhereThereWere()
        ' AddColons is shared Settings state, so Finally resets it and later tests see the default
        ' again.
        Settings.Default.AddColons = True
        Try
            ' With colons, the number becomes "n:" and the Dim, Do and Loop lines are numbered as
            ' well as plain statements.
            Assert.Equal("Sub A()|1:  Dim y As Long|2:  Do While y < 3|3:      y = y + 1|4:  Loop|End Sub",
                         Indent("Sub A()|Dim y As Long|Do While y < 3|y = y + 1|Loop|End Sub", TriState.False, EAdd.True))
            ' IfUsedInCode renumbers from 1 when the text had numbers (10 becomes "1:") and adds
            ' none when it had none.
            Assert.Equal("Sub A()|1:  x = 1|End Sub", Indent("Sub A()|10 x = 1|End Sub", TriState.False, EAdd.IfUsedInCode))
            Assert.Equal("Sub A()|    x = 1|End Sub", Indent("Sub A()|x = 1|End Sub", TriState.False, EAdd.IfUsedInCode))
        Finally
            Settings.Default.AddColons = False
        End Try
    End Sub

    <Fact>
    Public Sub TheErrorHandlerFollowsTheSetting()
        ' The default is put back in Finally, so the other tests still get a handler from
        ' UseDefault.
        Settings.Default.AddErrorsHandlers = False
        Try
            Assert.Equal("Sub A()|1   x = 1|End Sub", Indent("Sub A()|x = 1|End Sub"))
        Finally
            Settings.Default.AddErrorsHandlers = True
        End Try
    End Sub
End Class
