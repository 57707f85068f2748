' Computes molar masses of chemical formula strings for COM clients by parsing the text and
' summing element masses from a symbol table. After MolecularWeight normalises the text, GetParts
' cuts it at dots into parts, the part helpers take off each leading multiplier, GetGroups cuts a
' part into element or bracketed groups, and the group helpers take off each trailing count before
' GetSymbolMass finds the mass. Bracketed groups recurse back into MolecularWeight, and
' SetAtomicMass fills the Masses table when it is first needed. Binary comparison keeps =
' case-sensitive, which the uppercase test in GetGroups relies on.
Option Compare Binary

Imports System.Runtime.InteropServices

''' <summary>
''' The VBAMolecularWeight class provides mass and mass related calculations
''' </summary>
<ComVisible(True)> _
<Guid("AAA00961-AA05-AA92-AAAA-000000000210")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class VBAMolecularWeight
    ''' <summary>
    ''' Equals the number of symbols SetAtomicMass adds to Masses, one per element from H to Og.
    ''' </summary>
    Private Const ELEMENTS_COUNT As Integer = 118

    ''' <summary>
    ''' Symbol-to-mass table for this instance, keyed by the element symbol given to Collection.Add.
    ''' It stays empty until the first MolecularWeight call fills it through SetAtomicMass, and
    ''' every later call reuses it, including the recursive calls for bracketed groups.
    ''' </summary>
    Private Masses As New Collection


    ''' <summary>
    ''' The runtime calls this when the assembly is registered for COM. It passes the same GUID that
    ''' the class attribute declares to RegistrationHelper.DeleteOldVersionKeys.
    ''' </summary>
    <ComRegisterFunction()> _
    Friend Shared Sub Register(ByVal t As Type)
        Call RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000210")
    End Sub


    ''' <summary>
    ''' Self-check of the parsing helpers and MW against known results. A failing comparison raises
    ''' error 1000, and the handler reports it with Erl, the numeric label of the check that failed.
    ''' For example, label 32 checks CaCO3, whose mass 40.078 + 12.011 + 3 × 15.9994 = 100.087
    ''' rounds to 100.
    ''' </summary>
    Private Sub Test()
        On Error GoTo ErrorHandler
11:     If Me.GetParts("Na2CO3.1.5H2O2") <> "Na2CO3, 1.5H2O2" Then Err.Raise(1000)
12:     If Me.GetParts("2Na2CO3.3H2O2") <> "2Na2CO3, 3H2O2" Then Err.Raise(1000)
13:     If Me.GetParts("NaBO2.H2O2.3H2O") <> "NaBO2, H2O2, 3H2O" Then Err.Raise(1000)
14:     If Me.GetParts("Co3(Fe(CN)6)2.4NH3.6H2O") <> "Co3(Fe(CN)6)2, 4NH3, 6H2O" Then Err.Raise(1000)
15:     If Me.GetPartCount("1.5H2O2") <> 1.5 Then Err.Raise(1000)
16:     If Me.GetPartCount("Na2CO3") <> 1 Then Err.Raise(1000)
17:     If Me.GetPartCount("3H2O2") <> 3 Then Err.Raise(1000)
18:     If Me.GetPartSymbol("Na2CO3") <> "Na2CO3" Then Err.Raise(1000)
19:     If Me.GetPartSymbol("3H2O2") <> "H2O2" Then Err.Raise(1000)
20:     If Me.GetPartSymbol("1.5H2O2") <> "H2O2" Then Err.Raise(1000)
21:     If Me.GetGroups("Na2CO3") <> "Na2, C, O3" Then Err.Raise(1000)
22:     If Me.GetGroups("Co3(Fe(CN)6)2") <> "Co3, (Fe(CN)6)2" Then Err.Raise(1000)
23:     If Me.GetGroupCount("") <> 1 Then Err.Raise(1000)
24:     If Me.GetGroupCount("Fe") <> 1 Then Err.Raise(1000)
25:     If Me.GetGroupCount("Na2") <> 2 Then Err.Raise(1000)
26:     If Me.GetGroupCount("(Fe(CN)6)2") <> 2 Then Err.Raise(1000)
27:     If Me.GetGroupSymbol("Fe") <> "Fe" Then Err.Raise(1000)
28:     If Me.GetGroupSymbol("Na2") <> "Na" Then Err.Raise(1000)
29:     If Me.GetGroupSymbol("(Fe(CN)6)2") <> "(Fe(CN)6)" Then Err.Raise(1000)
30:     If Me.MW("") <> 0 Then Err.Raise(1000)
31:     If Me.MW("H2Hh") <> 0 Then Err.Raise(1000)
32:     If CInt(Me.MW("CaCO3")) <> 100 Then Err.Raise(1000)
33:     If CInt(Me.MW("Co3[Fe(CN)6]2")) <> 601 Then Err.Raise(1000)
34:     If CInt(Me.MW("Co3[Fe(CN)6]2.4NH3.6H2O")) <> 777 Then Err.Raise(1000)
        Exit Sub
ErrorHandler:
        MsgBox("Error in: MMW.Test." & Erl() & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Appends V to the comma-and-space list held in R. R is ByRef, so callers pass their own
    ''' function result and grow it in place. An empty R gets no leading separator, so adding 'A'
    ''' and then 'B' gives 'A, B'. This separator is exactly the one MolecularWeight splits on.
    ''' </summary>
    Private Sub Add(ByRef R As String, ByVal V As String)
        On Error GoTo ErrorHandler
11:     If Len(R) > 0 Then
            R = R & ", "
        End If
12:     R = R & V
        Exit Sub
' Like the other handlers in this class, this shows the method name and the last numeric label
' reached.
ErrorHandler:
        MsgBox("Error in: MMW.Add." & Erl() & vbCrLf & Err.Description)

    End Sub

    ''' <summary>
    ''' Splits a formula at the dots that separate parts, such as hydrate water, and returns them as
    ''' a ', ' list. A dot separates only when something other than digits and dots comes before it,
    ''' so a decimal multiplier stays attached. Trace 'Na2CO3.1.5H2O2': the first dot follows 'N',
    ''' so 'Na2CO3' is cut off. In '1.5H2O2' the dot at position 2 has only '1' before it, so the
    ''' search moves past it, finds no further dot, and the rest becomes the second part.
    ''' </summary>
    Private Function GetParts(ByVal Formula As String) As String
        On Error GoTo ErrorHandler
        Dim S As String
        Dim i As Integer
        Dim dotAt As Integer

11:     GetParts = ""
        ' Each pass removes one part from the front of Formula. The loop ends only through Exit
        ' Function, when Formula is empty or has no separating dot left.
        While True
12:         If Formula = "" Then
13:             Exit Function
            End If

14:         dotAt = InStr(Formula, ".")
' Re-entered with dotAt moved to the next dot whenever the previous dot turned out to be a decimal
' point inside the leading count.
TryAgain:
            ' A dot in the first position is dropped, and everything after it, further dots
            ' included, is added as the final part without more splitting.
            While True
16:             System.Windows.Forms.Application.DoEvents()
17:             If dotAt = 0 Then
18:                 Add(GetParts, Formula)
19:                 Exit Function
                ElseIf dotAt = 1 Then
21:                 Add(GetParts, Mid(Formula, 2))
22:                 Exit Function
                Else
23:                 For i = 1 To dotAt
24:                     S = Mid(Formula, i, 1)
25:                     If Not (IsNumeric(S) Or S = ".") Then
                            Exit For
                        End If
                        ' Reached only when every character up to and including the dot is a digit
                        ' or a dot, so the dot belongs to the count. InStr gives 0 when no later
                        ' dot exists, and the whole remaining text then becomes one part.
                        If i = dotAt Then
26:                         dotAt = InStr(dotAt + 1, Formula, ".")
27:                         GoTo TryAgain
                        End If
                    Next
                    ' Leaves only the inner loop, keeping dotAt at the dot that really separates
                    ' parts.
                    Exit While
                End If
            End While

28:         For i = dotAt + 1 To Len(Formula)
29:             S = Mid(Formula, i, 1)
30:             If Not IsNumeric(S) Then
                    Exit For
                End If
                ' Text after the dot made only of digits does not start a new part, so 'Fe2.3' is
                ' kept as one part. A trailing dot skips this loop entirely: the text before it is
                ' added and the remainder is empty, so the dot is simply dropped.
                If i = Len(Formula) Then
31:                 Add(GetParts, Formula)
32:                 Exit Function
                End If
            Next

33:         Add(GetParts, Left(Formula, dotAt - 1))
34:         Formula = Mid(Formula, dotAt + 1)

            ' Pending Windows Forms messages are processed on every pass of both loops, so other
            ' event handlers may run while a formula is being split.
            System.Windows.Forms.Application.DoEvents()
        End While
        Exit Function
' On a runtime error the function returns the part list built so far, after the message.
ErrorHandler:
        MsgBox("Error in: MMW.GetParts." & Erl() & vbCrLf & Err.Description)
    End Function

    ' split part into groups
    Private Function GetGroups(ByVal PartSymbol As String) As String
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim S As String
        ' First holds the bracket nesting depth, then is reused as the position of the matching
        ' closing bracket.
        Dim L As Integer

11:     GetGroups = ""
        ' Each pass cuts one group off the front of PartSymbol: either a bracketed group with its
        ' trailing count, or an element symbol with its count. For example, 'Co3(Fe(CN)6)2' gives
        ' 'Co3' and then '(Fe(CN)6)2'.
        While True
            ' if empty part symbol, exit
12:         If PartSymbol = "" Then
13:             Exit Function
            End If

            ' if single character then assume element
            If Len(PartSymbol) = 1 Then
14:             Add(GetGroups, PartSymbol)
15:             Exit Function
            End If

            If Left(PartSymbol, 1) = "(" Then
16:             L = 0
                ' Scans for the ')' that closes the opening bracket, counting nested pairs. In
                ' '(Fe(CN)6)2' the ')' at position 7 only brings the depth back to 0, and the one
                ' at 9 ends the scan. With no matching ')', L becomes the string length, so the
                ' whole rest becomes one group.
                For i = 2 To Len(PartSymbol)
17:                 S = Mid(PartSymbol, i, 1)
18:                 If S = ")" And L = 0 Then
                        Exit For
                    End If
                    If S = "(" Then
19:                     L = L + 1
                    ElseIf S = ")" Then
20:                     L = L - 1
                    End If
                Next

21:             If i > Len(PartSymbol) Then
22:                 L = Len(PartSymbol)
                Else
23:                 L = i
                End If

                ' Extends the group over the digits that follow the closing bracket, so the count
                ' stays with the bracketed group.
                For i = (L + 1) To Len(PartSymbol)
24:                 S = Mid(PartSymbol, i, 1)
25:                 If Not IsNumeric(S) Then
                        ' The group ends at its last count digit, before the next atom.
                        i = i - 1
                        Exit For
                    End If
                Next

26:             If i > Len(PartSymbol) Then
                    ' A count that runs to the end leaves i one past the last character, so it is
                    ' pulled back to keep Left and Mid in range.
                    i = Len(PartSymbol)
                End If

27:             Add(GetGroups, Left(PartSymbol, i))
28:             PartSymbol = Mid(PartSymbol, i + 1)
            Else
                ' Element branch: the symbol runs up to, but not including, the next uppercase
                ' letter, '(' or '.', keeping lowercase letters and digits, so 'Na2CO3' yields
                ' 'Na2', 'C', 'O3'. The uppercase test also stops at other characters UCase leaves
                ' unchanged, such as ')'.
                For i = 2 To Len(PartSymbol)
29:                 S = Mid(PartSymbol, i, 1)
30:                 If (UCase(S) = S And Not IsNumeric(S)) Or S = "(" Or S = "." Then
                        Exit For
                    End If
                Next
31:             Add(GetGroups, Left(PartSymbol, i - 1))
32:             If i > Len(PartSymbol) Then
                    ' No stop character was found, so the group reaches the end of the part and
                    ' splitting is finished.
                    Exit While
                End If

33:             PartSymbol = Mid(PartSymbol, i)
            End If
        End While


34:     Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.GetGroups." & Erl() & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Turns a group symbol, already stripped of its count, into a mass. An empty symbol gives 0. A
    ''' bracketed symbol is weighed by calling MolecularWeight on the text inside the brackets, so
    ''' nesting recurses to any depth. Any other symbol is looked up in Masses. Because the
    ''' recursive call normalises its text again, all-lowercase bracket content such as '(cn)' is
    ''' read as 'CN'.
    ''' </summary>
    Private Function GetSymbolMass(ByVal GroupSymbol As String) As Single
11:     If GroupSymbol = "" Then
12:         GetSymbolMass = 0
        ElseIf Left(GroupSymbol, 1) = "(" And Right(GroupSymbol, 1) = ")" Then
14:         GetSymbolMass = MolecularWeight(Mid(GroupSymbol, 2, Len(GroupSymbol) - 2))
        Else
            ' A symbol missing from Masses makes Item raise an error. Execution resumes at Exit
            ' Function with the default 0, which MolecularWeight then turns into a total of 0.
            On Error Resume Next
15:         GetSymbolMass = CSng(Val(Masses.Item(GroupSymbol)))
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Return the molecular weight for the supplied formula
    ''' </summary>
    ''' <param name="Formula">Chemical formula whose molecular weight is to be returned</param>
    ''' <returns>Returns Single - the molecular weight of the formula</returns>
    ''' <remarks>
    ''' Groups may be enclosed in (), [] or &lt;&gt;.
    ''' Spaces are ignored.
    ''' Invalid formula strings return 0.
    ''' </remarks>
    Public Function MW(ByVal Formula As String) As Single
        ' Returns exactly what MolecularWeight returns, including 0 for text it cannot weigh, so
        ' MW("CaCO3") gives about 100.087.
        On Error GoTo ErrorHandler
        ' convenient alias for MolecularWeight
11:     Return Me.MolecularWeight(Formula)
        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.MW." & Erl() & vbCrLf & Err.Description)
    End Function
    ''' <summary>
    ''' Return the molecular weight for the supplied formula
    ''' </summary>
    ''' <param name="Formula">Chemical formula whose molecular weight is to be returned</param>
    ''' <returns>Returns Single - the molecular weight of the formula</returns>
    ''' <remarks>
    ''' Groups may be enclosed in (), [] or &lt;&gt;.
    ''' Spaces are ignored.
    ''' Invalid formula strings return 0.
    ''' </remarks>
    Public Function MolecularMass(ByVal Formula As String) As Single
        On Error GoTo ErrorHandler
        ' convenient alias for MolecularWeight
11:     Return Me.MolecularWeight(Formula)
        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.MolecularMass." & Erl() & vbCrLf & Err.Description)
    End Function
    ''' <summary>
    ''' Return the molecular weight for the supplied formula
    ''' </summary>
    ''' <param name="Formula">Chemical formula whose molecular weight is to be returned</param>
    ''' <returns>Returns Single - the molecular weight of the formula</returns>
    ''' <remarks>
    ''' Groups may be enclosed in (), [] or &lt;&gt;.
    ''' Spaces are ignored.
    ''' Invalid formula strings return 0.
    ''' </remarks>
    Public Function MolecularWeight(ByVal Formula As String) As Single
        ' Part mass is the part's multiplier × Σ(group count × symbol mass), and the result is the
        ' sum of the part masses. For '2Na2CO3.3H2O2' that is 2 × (2 × 22.98977 + 12.011 + 3 ×
        ' 15.9994) + 3 × (2 × 1.00794 + 2 × 15.9994) = 211.977 + 102.044 ≈ 314.02.
        On Error GoTo ErrorHandler
        ' Parts come from GetParts after spaces are removed and commas are turned into dots. So
        ' 'CuSO4, 5H2O' and 'CuSO4.5H2O' both split into 'CuSO4' and '5H2O'. A formula of only
        ' spaces becomes empty here and still yields 0.
        Dim Parts() As String
        Dim Part As String
        Dim PartSymbol As String
        ' Single, so fractional multipliers such as the 1.5 in '1.5H2O2' are kept.
        Dim PartCount As Single
        Dim Group As String
        Dim GroupSymbol As String
        Dim GroupCount As Single
        Dim GroupMass As Single
        Dim PartMass As Single

        ' return 0 for empty string
11:     If Formula = "" Then
12:         MolecularWeight = 0
            Exit Function
        End If

        ' Load default symbols and masses if not already set up
13:     If Masses Is Nothing Then _
            Call SetAtomicMass()
14:     If Masses.Count = 0 Then _
            Call SetAtomicMass()

        ' remove spaces, allow for [], () or <> grouping
15:     Formula = Replace(Formula, " ", "")
16:     Formula = Replace(Formula, "[", "(")
17:     Formula = Replace(Formula, "<", "(")
18:     Formula = Replace(Formula, "]", ")")
19:     Formula = Replace(Formula, ">", ")")

        ' if formula same as lcase, then change to ucase
20:     If StrComp(LCase(Formula), Formula) = 0 Then Formula = UCase(Formula)

22:
23:     Formula = Replace(Formula, ",", ".")
24:     Parts = Split(GetParts(Formula), ", ")

25:     For Each Part In Parts

26:         PartCount = GetPartCount(Part)
27:         PartSymbol = GetPartSymbol(Part)

28:         PartMass = 0

29:         For Each Group In Split(GetGroups(PartSymbol), ", ")

30:             GroupCount = GetGroupCount(Group)
31:             GroupSymbol = GetGroupSymbol(Group)
32:             GroupMass = GetSymbolMass(GroupSymbol)

33:             If GroupMass = 0 Then
34:                 MolecularWeight = 0
                    ' Any group whose mass is 0 makes the whole formula 0: an unknown symbol, an
                    ' empty group, or bracket content that itself weighs 0. For example, 'H2Hh'
                    ' stops at 'Hh' even though H2 was already counted.
                    Exit Function
                End If

35:             GroupMass = GroupCount * GroupMass

36:             PartMass = PartMass + GroupMass

            Next

37:         PartMass = PartCount * PartMass

38:         MolecularWeight = MolecularWeight + PartMass
        Next
39:     Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.MolecularWeight." & Erl() & vbCrLf & Err.Description)
    End Function

    ''' <summary>
    ''' Reads a part's leading multiplier by passing the run of digits and dots at its start to Val,
    ''' which takes '.' as the decimal point whatever the locale. So '1.5H2O2' gives 1.5, '3H2O2'
    ''' gives 3, and a part with no leading digit gives 1.
    ''' </summary>
    Private Function GetPartCount(ByVal Part As String) As Single
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim S As String

        ' return 1 for empty string
11:     If Part = "" Then
12:         GetPartCount = 1
            Exit Function
        End If

        For i = 1 To Len(Part)
13:         S = Mid(Part, i, 1)
14:         If Not (IsNumeric(S) Or S = ".") Then
                Exit For
            End If
        Next
15:     If i = 1 Then
16:         GetPartCount = 1
        Else
17:         GetPartCount = CSng(Val(Left(Part, i - 1)))
        End If

        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.GetPartCount." & Erl() & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Reads a group's count from its trailing digits: 'Na2' and '(Fe(CN)6)2' give 2, and 'Fe'
    ''' gives 1. A group made only of digits, such as '12', is read whole as 12.
    ''' </summary>
    Private Function GetGroupCount(ByVal Group As String) As Single
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim S As String

        ' return 1 for empty string
11:     If Group = "" Then
12:         GetGroupCount = 1
            Exit Function
        End If

        For i = Len(Group) To 1 Step -1
13:         S = Mid(Group, i, 1)
14:         If Not IsNumeric(S) Then
                Exit For
            End If
        Next
15:     If i = Len(Group) Then
16:         GetGroupCount = 1
        Else
17:         GetGroupCount = CSng(Mid(Group, i + 1))
        End If
        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.GetGroupCount." & Erl() & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Returns the part with any single leading dot and its leading multiplier removed, so
    ''' '1.5H2O2' and '3H2O2' both give 'H2O2'. When the part is all digits and dots, i runs past
    ''' the end and is clamped, leaving only the last character: '12' gives '2'.
    ''' </summary>
    Private Function GetPartSymbol(ByVal Part As String) As String
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim S As String

        ' return empty string for no part
11:     If Part = "" Then
12:         GetPartSymbol = ""
            Exit Function
        End If

        ' strip leading period if present
13:     If Left(Part, 1) = "." Then
14:         Part = Mid(Part, 2)
15:         If Part = "" Then
16:             GetPartSymbol = ""
                Exit Function
            End If
        End If

        For i = 1 To Len(Part)
17:         S = Mid(Part, i, 1)
18:         If Not (IsNumeric(S) Or S = ".") Then
                Exit For
            End If
        Next
19:     If i > Len(Part) Then
            i = Len(Part)
        End If
20:     GetPartSymbol = Mid(Part, i)
        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.GetPartSymbol." & Erl() & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Strips the trailing count, digits and dots, from a group: 'Na2' gives 'Na', and '(Fe(CN)6)2'
    ''' gives '(Fe(CN)6)' because the scan stops at the closing bracket. A group that is all digits
    ''' leaves i at 0, which is raised to 1, so its first character is returned.
    ''' </summary>
    Private Function GetGroupSymbol(ByVal Group As String) As String
        On Error GoTo ErrorHandler
        Dim i As Integer
        Dim S As String

        ' return empty string for no part
11:     If Group = "" Then
12:         GetGroupSymbol = ""
            Exit Function
        End If

        For i = Len(Group) To 1 Step -1
13:         S = Mid(Group, i, 1)
14:         If Not (IsNumeric(S) Or S = ".") Then
                Exit For
            End If
        Next
15:     If i < 1 Then
            i = 1
        End If
16:     GetGroupSymbol = Left(Group, i)
        Exit Function
ErrorHandler:
        MsgBox("Error in: MMW.GetGroupSymbol." & Erl() & vbCrLf & Err.Description)

    End Function

    ''' <summary>
    ''' Fills Masses with one mass per element symbol. Collection.Add raises an error for a key that
    ''' is already present, so this must run only on an empty collection, which MolecularWeight
    ''' checks before calling it. Values from Rf on are added as Double or Integer, but
    ''' GetSymbolMass converts every value through Val and CSng, so each lookup still yields a
    ''' Single.
    ''' </summary>
    Private Sub SetAtomicMass()
        On Error GoTo ErrorHandler
        ' Masses are molecular weights of the elements as obtained
        ' from the currently valid CRC handbook
1:      Masses.Add(CSng(1.00794), "H")                                  '     Hydrogen
2:      Masses.Add(CSng(4.002602), "He")                                '     Helium
3:      Masses.Add(CSng(6.941), "Li")                                   '     Lithium
4:      Masses.Add(CSng(9.012182), "Be")                                '     Beryllium
5:      Masses.Add(CSng(10.811), "B")                                   '     Boron
6:      Masses.Add(CSng(12.011), "C")                                   '     Carbon
7:      Masses.Add(CSng(14.00674), "N")                                 '     Nitrogen
8:      Masses.Add(CSng(15.9994), "O")                                  '     Oxygen
9:      Masses.Add(CSng(18.9984), "F")                                  '     Fluorine
10:     Masses.Add(CSng(20.1797), "Ne")                                 '     Neon
11:     Masses.Add(CSng(22.98977), "Na")                                '     Sodium
12:     Masses.Add(CSng(24.305), "Mg")                                  '     Magnesium
13:     Masses.Add(CSng(26.98154), "Al")                                '     Aluminum
14:     Masses.Add(CSng(28.0855), "Si")                                 '     Silicon
15:     Masses.Add(CSng(30.97376), "P")                                 '     Phosphorus
16:     Masses.Add(CSng(32.066), "S")                                   '     Sulfur
17:     Masses.Add(CSng(35.4527), "Cl")                                 '     Chlorine
18:     Masses.Add(CSng(39.948), "Ar")                                  '     Argon
19:     Masses.Add(CSng(39.0983), "K")                                  '     Potassium
20:     Masses.Add(CSng(40.078), "Ca")                                  '     Calcium
21:     Masses.Add(CSng(44.95591), "Sc")                                '     Scandium
22:     Masses.Add(CSng(47.88), "Ti")                                   '     Titanium
23:     Masses.Add(CSng(50.9415), "V")                                  '     Vanadium
24:     Masses.Add(CSng(51.9961), "Cr")                                 '     Chromium
25:     Masses.Add(CSng(54.93805), "Mn")                                '     Manganese
26:     Masses.Add(CSng(55.847), "Fe")                                  '     Iron
27:     Masses.Add(CSng(58.9332), "Co")                                 '     Cobalt
28:     Masses.Add(CSng(58.69), "Ni")                                   '     Nickel
29:     Masses.Add(CSng(63.546), "Cu")                                  '     Copper
30:     Masses.Add(CSng(65.39), "Zn")                                   '     Zinc
31:     Masses.Add(CSng(69.723), "Ga")                                  '     Gallium
32:     Masses.Add(CSng(72.61), "Ge")                                   '     Germanium
33:     Masses.Add(CSng(74.92159), "As")                                '     Arsenic
34:     Masses.Add(CSng(78.96), "Se")                                   '     Selenium
35:     Masses.Add(CSng(79.904), "Br")                                  '     Bromine
36:     Masses.Add(CSng(83.8), "Kr")                                    '     Krypton
37:     Masses.Add(CSng(85.4678), "Rb")                                 '     Rubidium
38:     Masses.Add(CSng(87.62), "Sr")                                   '     Strontium
39:     Masses.Add(CSng(88.90585), "Y")                                 '     Yttrium
40:     Masses.Add(CSng(91.224), "Zr")                                  '     Zirconium
41:     Masses.Add(CSng(92.90638), "Nb")                                '     Niobium
42:     Masses.Add(CSng(95.94), "Mo")                                   '     Molybdenum
43:     Masses.Add(CSng(98.9063), "Tc")                                 '     Technetium
44:     Masses.Add(CSng(101.07), "Ru")                                  '     Ruthenium
45:     Masses.Add(CSng(102.9055), "Rh")                                '     Rhodium
46:     Masses.Add(CSng(106.42), "Pd")                                  '     Palladium
47:     Masses.Add(CSng(107.8682), "Ag")                                '     Silver
48:     Masses.Add(CSng(112.411), "Cd")                                 '     Cadmium
49:     Masses.Add(CSng(114.82), "In")                                  '     Indium
50:     Masses.Add(CSng(118.71), "Sn")                                  '     Tin
51:     Masses.Add(CSng(121.75), "Sb")                                  '     Antimony
52:     Masses.Add(CSng(127.6), "Te")                                   '     Tellurium
53:     Masses.Add(CSng(126.9045), "I")                                 '     Iodine
54:     Masses.Add(CSng(131.29), "Xe")                                  '     Xenon
55:     Masses.Add(CSng(132.9054), "Cs")                                '     Cesium
56:     Masses.Add(CSng(137.327), "Ba")                                 '     Barium
57:     Masses.Add(CSng(138.9055), "La")                                '     Lanthanum
58:     Masses.Add(CSng(140.115), "Ce")                                 '     Cerium
59:     Masses.Add(CSng(140.9077), "Pr")                                '     Praseodymium
60:     Masses.Add(CSng(144.24), "Nd")                                  '     Neodymium
61:     Masses.Add(CSng(146.9151), "Pm")                                '     Promethium
62:     Masses.Add(CSng(150.36), "Sm")                                  '     Samarium
63:     Masses.Add(CSng(151.965), "Eu")                                 '     Europium
64:     Masses.Add(CSng(157.25), "Gd")                                  '     Gadolinium
65:     Masses.Add(CSng(158.9253), "Tb")                                '     Terbium
66:     Masses.Add(CSng(162.5), "Dy")                                   '     Dysprosium
67:     Masses.Add(CSng(164.9303), "Ho")                                '     Holmium
68:     Masses.Add(CSng(167.26), "Er")                                  '     Erbium
69:     Masses.Add(CSng(168.9342), "Tm")                                '     Thulium
70:     Masses.Add(CSng(173.04), "Yb")                                  '     Ytterbium
71:     Masses.Add(CSng(174.967), "Lu")                                 '     Lutetium
72:     Masses.Add(CSng(178.49), "Hf")                                  '     Hafnium
73:     Masses.Add(CSng(180.9479), "Ta")                                '     Tantalum
74:     Masses.Add(CSng(183.85), "W")                                   '     Tungsten
75:     Masses.Add(CSng(186.207), "Re")                                 '     Rhenium
76:     Masses.Add(CSng(190.2), "Os")                                   '     Osmium
77:     Masses.Add(CSng(192.22), "Ir")                                  '     Iridium
78:     Masses.Add(CSng(195.08), "Pt")                                  '     Platinum
79:     Masses.Add(CSng(196.9665), "Au")                                '     Gold
80:     Masses.Add(CSng(200.59), "Hg")                                  '     Mercury
81:     Masses.Add(CSng(204.3833), "Tl")                                '     Thallium
82:     Masses.Add(CSng(207.2), "Pb")                                   '     Lead
83:     Masses.Add(CSng(208.9804), "Bi")                                '     Bismuth
84:     Masses.Add(CSng(208.9824), "Po")                                '     Polonium
85:     Masses.Add(CSng(209.9871), "At")                                '     Astatine
86:     Masses.Add(CSng(222.0176), "Rn")                                '     Radon
87:     Masses.Add(CSng(223.0197), "Fr")                                '     Francium
88:     Masses.Add(CSng(226.0254), "Ra")                                '     Radium
89:     Masses.Add(CSng(227.0278), "Ac")                                '     Actinium
90:     Masses.Add(CSng(232.0381), "Th")                                '     Thorium
91:     Masses.Add(CSng(231.0359), "Pa")                                '     Protactinium
92:     Masses.Add(CSng(238.0289), "U")                                 '     Uranium
93:     Masses.Add(CSng(237.0482), "Np")                                '     Neptunium
94:     Masses.Add(CSng(244.0642), "Pu")                                '     Plutonium
95:     Masses.Add(CSng(243.0614), "Am")                                '     Americium
96:     Masses.Add(CSng(247.0703), "Cm")                                '     Curium
97:     Masses.Add(CSng(247.0703), "Bk")                                '     Berkelium
98:     Masses.Add(CSng(251.0796), "Cf")                                '     Californium
99:     Masses.Add(CSng(252.0829), "Es")                                '     Einsteinium
100:    Masses.Add(CSng(257.0951), "Fm")                                '     Fermium
101:    Masses.Add(CSng(258.0986), "Md")                                '     Mendelevium
102:    Masses.Add(CSng(259.1009), "No")                                '     Nobelium
103:    Masses.Add(CSng(260.1053), "Lr")                                '     Lawrencium
104:    Masses.Add(261.1087, "Rf")                                      '     Rutherfordium
105:    Masses.Add(262.1138, "Db")                                      '     Dubnium
106:    Masses.Add(263.1182, "Sg")                                      '     Seaborgium
107:    Masses.Add(262.1229, "Bh")                                      '     Bohrium
108:    Masses.Add(265, "Hs")                                           '     Hassium
109:    Masses.Add(266, "Mt")                                           '     Meitnerium
110:    Masses.Add(269, "Ds")                                           '     Darmstadtium
111:    Masses.Add(272, "Rg")                                           '     Roentgenium
112:    Masses.Add(277, "Cn")                                           '     Copernicium
113:    Masses.Add(286, "Nh")                                           '     Nihonium
114:    Masses.Add(289, "Fl")                                           '     Flerovium
115:    Masses.Add(288, "Mc")                                           '     Moscovium
116:    Masses.Add(292, "Lv")                                           '     Livermorium
117:    Masses.Add(294, "Ts")                                           '     Tennessine
118:    Masses.Add(294, "Og")                                           '     Oganesson
        Exit Sub
ErrorHandler:
        Call MsgBox("Error in: MMW.SetAtomicMass." & Erl() & vbCrLf & Err.Description)
    End Sub

End Class
