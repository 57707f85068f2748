Imports OfficeProgrammingHelper

''' <summary>
''' The COM classes as a macro uses them: created by ProgId and called late bound.
''' </summary>
Public Class MacroClassesTests

    ''' <summary>
    ''' A scratch folder under the temp path. DirectoryAndFile deletes it at its end, and
    ''' ColorAndScreenMeasure creates it again before saving its image.
    ''' </summary>
    Private ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "OfficeProgrammingHelperTests")

    <Fact>
    Public Sub NPHandsOutItsHelpers()
        ' Late bound through CreateObject, so each member below is found by name at run time, as
        ' in a macro.
        Dim NP As Object = CreateObject("OfficeProgrammingHelper.NP")
        Assert.Equal(GetType(NP).Assembly.GetName().Version.ToString(), NP.Version)
        ' Pure red has brightness 0.5, as HSL lightness gives: (max 1 + min 0) / 2.
        Assert.Equal(0.5F, NP.Color.GetBrightness(255, 0, 0))
        Assert.Equal(Screen.PrimaryScreen.WorkingArea.Width, NP.Screen.Width)
        Assert.IsType(Of VBAText)(NP.Text)
        NP.Clipboard.SetText("clip")
        Assert.Equal("clip", NP.Clipboard.GetText())
        Using Picture As New Bitmap(2, 2)
            ' The clipboard holds an image and no text here, and it still holds the image after
            ' Ascii2Unicode.
            Clipboard.SetImage(Picture)
            NP.Clipboard.Ascii2Unicode()
            Assert.True(Clipboard.ContainsImage())
        End Using
        ' Armed before About because the box is modal and About returns only once it is answered.
        ' Seen(0) is the box's type name and Seen(1) its text.
        Dim Seen = Answer({DialogResult.OK})
        NP.About()
        Assert.Equal("This Application is by:" & vbCrLf & "ObbeTro", Seen(1))
    End Sub

    <Fact>
    Public Sub DirectoryAndFileWorkOnNestedPathsAndReportAFailedRead()
        Dim Directory As Object = CreateObject("OfficeProgrammingHelper.VBADirectory")
        Dim File As Object = CreateObject("OfficeProgrammingHelper.VBAFile")
        ' One call makes both levels, and File.Exists is expected to say True for a directory
        ' path.
        Directory.CreateDirectory(IO.Path.Combine(Root, "a", "b"))
        Assert.True(File.Exists(IO.Path.Combine(Root, "a", "b")))
        Directory.Move(IO.Path.Combine(Root, "a"), IO.Path.Combine(Root, "c"))
        Assert.True(Directory.Exists(IO.Path.Combine(Root, "c", "b")))
        ' A failed read is reported in the returned text, starting "{Error}", rather than raised.
        Assert.StartsWith("{Error}", File.ReadAllText(IO.Path.Combine(Root, "missing.txt")))
        ' Root still holds c\b here, so Delete must remove the subfolders too.
        Directory.Delete(Root)
        Assert.False(Directory.Exists(Root))
        ' Expected mappings: a drive URL becomes a drive path, the localhost host is dropped
        ' leaving a relative path, and a plain path passes unchanged. %20 is decoded to a space,
        ' and any other host gives a UNC path.
        Assert.Equal("C:\Docs\a.txt", File.GetLocalPathFromUrl("file:///C:/Docs/a.txt"))
        Assert.Equal("Docs\a.txt", File.GetLocalPathFromUrl("file://localhost/Docs/a.txt"))
        Assert.Equal("C:\Docs", File.GetLocalPathFromUrl("C:\Docs"))
        Assert.Equal("C:\My Docs\a.txt", File.GetLocalPathFromUrl("file:///C:/My%20Docs/a.txt"))
        Assert.Equal("\\server\share\a.txt", File.GetLocalPathFromUrl("file://server/share/a.txt"))
    End Sub

    <Fact>
    Public Sub ColorAndScreenMeasure()
        Dim Color As Object = CreateObject("OfficeProgrammingHelper.VBAColor")
        ' White gives a Y of 100, checked to three decimals.
        Assert.Equal(100.0, Color.ToY(255, 255, 255), 3)
        IO.Directory.CreateDirectory(Root)
        Dim Image As String = IO.Path.Combine(Root, "red.png")
        Using Red As New Bitmap(4, 4)
            Using g = Graphics.FromImage(Red)
                g.Clear(Drawing.Color.Red)
            End Using
            Red.Save(Image)
        End Using
        ' A solid red 4x4 image has the same 0.5 brightness as one red pixel, checked to two
        ' decimals.
        Assert.Equal(0.5F, Color.ImageGetBrightness(Image), 2)
        Dim VBAScreen As Object = CreateObject("OfficeProgrammingHelper.VBAScreen")
        Assert.Equal(567, VBAScreen.CM)
        Assert.Equal(Screen.PrimaryScreen.WorkingArea.Height, VBAScreen.Height)
    End Sub

    <Fact>
    Public Sub WhereAppenAddsConditionsOnlyForValues()
        Dim SQL As Object = CreateObject("OfficeProgrammingHelper.VBASQL")
        Dim Where As String = ""
        ' A value of only spaces, and a non-numeric value for a numeric field, both add nothing,
        ' so Where stays empty.
        SQL.WhereAppen(Where, "Nome", "  ")
        SQL.WhereAppen(Where, "Id", "x", True)
        Assert.Equal("", Where)
        SQL.WhereAppen(Where, "Nome", "O'Neil")
        SQL.WhereAppen(Where, "Id", 5, True)
        ' Text becomes a LIKE with * on both sides and its quote doubled; a numeric value becomes
        ' "=". Each condition is wrapped in parentheses and joined with " AND ".
        Assert.Equal("( [Nome] LIKE '*O''Neil*') AND ( [Id] =5)", Where)
    End Sub

    <Fact>
    Public Sub DateFixMovesDaysIntoTheNeighbouringMonth()
        Dim SQL As Object = CreateObject("OfficeProgrammingHelper.VBASQL")
        ' Each case pairs an input {Y, M, D} with the expected result. Day 0 goes back to the last
        ' day of the previous month, across years too. A day past the month's end rolls forward,
        ' so 2024-02-30 becomes 03-01 in a leap year, as does 2023-02-29.
        For Each Case_ In {({2024, 1, 0}, {2023, 12, 31}), ({2023, 3, 0}, {2023, 2, 28}), ({2023, 12, 32}, {2024, 1, 1}), ({2024, 2, 30}, {2024, 3, 1}), ({2023, 2, 29}, {2023, 3, 1})}
            Dim Y As Integer = Case_.Item1(0), M As Integer = Case_.Item1(1), D As Integer = Case_.Item1(2)
            ' The asserts read Y, M and D back, so DateFix must change them through its arguments.
            SQL.DateFix(Y, M, D)
            Assert.Equal(Case_.Item2, {Y, M, D})
        Next
    End Sub

    <Fact>
    Public Sub MolecularWeightSumsTheFormulaAndGivesZeroForABadOne()
        Dim Weight As Object = CreateObject("OfficeProgrammingHelper.VBAMolecularWeight")
        ' CaCO3 traced: 40.078 + 12.011 + 3 × 15.999 = 100.086, within two decimals of 100.087.
        Assert.Equal(100.087, Weight.MW("CaCO3"), 2)
        ' Lower case is accepted: h2o gives 2 × 1.008 + 15.999 = 18.015.
        Assert.Equal(18.015, Weight.MolecularWeight("h2o"), 2)
        ' Brackets, nested parentheses and dotted parts with leading multipliers all in one
        ' formula; CInt rounds the total, which must come to 777.
        Assert.Equal(777, CInt(Weight.MolecularMass("Co3[Fe(CN)6]2.4NH3.6H2O")))
        ' An unknown symbol gives 0 rather than an error.
        Assert.Equal(0F, Weight.MW("H2Hh"))
        Assert.Equal(132.14, Weight.MW("(NH4)2SO4"), 2)
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture writes decimals with a comma, yet "1.5" must still read as one and a
        ' half. Traced: Na2CO3 105.988 + 1.5 × H2O2 34.014 = 157.009.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(157.01, Weight.MW("Na2CO3.1.5H2O2"), 2)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        ' The same calculator called early bound on the class itself.
        Dim Mass As New CMolecularWeight
        Assert.Equal(249.686, Mass.GetMass("CuSO4.5H2O"), 2)
        ' The middle dot "·" splits off the hydrate just as "." does.
        Assert.Equal(453.33, Mass.GetMass("(NH4)Al(SO4)2·12H2O"), 2)
        ' The expectation equals CaCO3, so "Co" here is read as carbon and oxygen, not as cobalt.
        Assert.Equal(100.087, Mass.GetMass("CaCo3"), 2)
        Assert.Equal(0F, Mass.GetMass("Xx2"))
    End Sub

    <Fact>
    Public Sub ErrorsAreLogged()
        ' The error is expected to end up in the log file at that fixed path, with the class and
        ' method named.
        CreateObject("OfficeProgrammingHelper.NP").RaiseDotNetError()
        Assert.Contains("NP.RaiseDotNetError", IO.File.ReadAllText("C:\Temp\Errors.txt"))
    End Sub
End Class
