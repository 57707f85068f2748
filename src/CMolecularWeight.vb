' Computes a molar mass from a chemical formula string. The formula is normalised, split into dot-
' or comma-separated parts for hydrates and adducts, and the element masses in each part are
' summed. GetMass builds the shared mass table through SetAtomicMass on its first call, then calls
' itself on each parenthesised group, so nesting of any depth is handled by recursion. The table
' and the sorted symbol list are Shared, so every instance reads the same data after that first
' call.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

<System.Runtime.InteropServices.ComVisible(False)>
Public Class CMolecularWeight
    ''' <summary>
    ''' Initial capacity of the mass dictionary, one slot per element symbol added in SetAtomicMass.
    ''' </summary>
    Private Const ELEMENT_COUNT As Integer = 118
    ''' <summary>
    ''' Symbol-to-mass table with case-sensitive keys, so "co" and "Co" are different keys; it is
    ''' filled once by SetAtomicMass.
    ''' </summary>
    Private Shared AtomicMass As Dictionary(Of String, Single)
    ''' <summary>
    ''' Sorted, read-only copy of the table's keys, used only to check that a parsed symbol exists
    ''' before the dictionary lookup.
    ''' </summary>
    Private Shared Elements As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Runs GetMass on bracketed, hydrate and middle-dot formulas and discards the results, so only
    ''' reported errors show; Stop breaks into the debugger when ErrMsg returns True.
    ''' </summary>
    Friend Sub Test()
        Try
            GetMass("Co3[Fe(CN)6]2")
            GetMass("Co3[Fe(CN)6]2.4NH3.6H2O")
            GetMass("(NH4)Al(SO4)2·12H2O")
            If _ErrMsg.ErrMsg("", False, "", False) Then Stop
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
    ''' <summary>
    ''' Returns the molar mass as a Single, or 0 for blank input, an unknown symbol at the top
    ''' level, or any exception. For "Co3[Fe(CN)6]2", the brackets become "Co3(Fe(CN)6)2". Co gives
    ''' 58.9332 × 3 = 176.7996. The group recurses on "Fe(CN)6" = 55.847 + (12.011 + 14.00674) × 6 =
    ''' 211.95344, times 2 = 423.90688. The total is about 600.71.
    ''' </summary>
    Public Function GetMass(ByVal strFormula As String) As Single
        Try
            If String.IsNullOrWhiteSpace(strFormula) Then Return 0
            ' The table must exist before any lookup below; recursive calls find it already built.
            If AtomicMass Is Nothing Then SetAtomicMass()
            'If the user has changed the case of one or more characters of an element, change it back.
            strFormula = Replace(strFormula, " ", "")
            ' Square and angle brackets become parentheses, so PATTERN2 needs only one grouping
            ' form. A "-" or "·" then counts as a hydrate separator like ".".
            strFormula = Replace(strFormula, "[", "(")
            strFormula = Replace(strFormula, "<", "(")
            strFormula = Replace(strFormula, "]", ")")
            strFormula = Replace(strFormula, ">", ")")
            strFormula = Replace(strFormula, "-", ".")
            strFormula = Replace(strFormula, "·", ".")
            strFormula = Replace(strFormula, " ", "")
            ' An all-lowercase formula is treated as input whose case was lost and is uppercased,
            ' so "h2o" becomes "H2O". Mixed-case input is left alone because "Co" (cobalt) and
            ' "CO" (carbon plus oxygen) weigh differently.
            If StrComp(strFormula.ToLower, strFormula, CompareMethod.Binary) = 0 Then
                strFormula = strFormula.ToUpper
            End If
            If strFormula.Length > 2 Then
                ' A formula ending in "Co3" or "Co2" is read as carbonate or carbon dioxide, and
                ' every occurrence of that text is rewritten, so "CaCo3" becomes "CaCO3". The
                ' comparison is binary, so "CO3" itself does not match.
                If StrComp(Right(strFormula, 3), "Co3", CompareMethod.Binary) = 0 Then
                    strFormula = Replace(strFormula, "Co3", "CO3")
                ElseIf StrComp(Right(strFormula, 3), "Co2", CompareMethod.Binary) = 0 Then
                    strFormula = Replace(strFormula, "Co2", "CO2")
                End If
            End If
            ' Each part starts at the string start or after "." or ",". It may carry a leading
            ' multiplier N, such as the 6 in "6H2O", and runs lazily up to the next separator or
            ' the end.
            Const PATTERN1 = "(?:^|\.|\,)(?<N>\d+\.?\d*)?(?<F>.+?)(?=\.|\,|$)"
            Dim rexSeparateCompounds As Regex = New Regex(PATTERN1)
            ' Symbol is one capital letter plus an optional lowercase letter, or a parenthesized
            ' group whose inner groups are balanced (the "d" group counts the open ones).
            ' Characters matching neither alternative are skipped by Matches, not reported.
            Const PATTERN2 = "(?<Symbol>[A-Z][a-z]?|\((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\))(?<Count>\d+)?"
            Dim rexParseComponent As Regex = New Regex(PATTERN2)
            Dim matches1 = rexSeparateCompounds.Matches(strFormula)
            Dim MolecularWeight As Single
            For Each match1 As Match In matches1
                ' For "Co3(Fe(CN)6)2.4NH3.6H2O", the (N, F) pairs are ("", "Co3(Fe(CN)6)2"), ("4",
                ' "NH3") and ("6", "H2O").
                Dim strN As String = match1.Groups.Item("N")?.Value
                Dim strF As String = match1.Groups.Item("F")?.Value
                Dim matches2 = rexParseComponent.Matches(strF)
                Dim SubTotal As Single = 0
                For Each match2 As Match In matches2
                    Dim strSymbol As String = match2.Groups.Item("Symbol")?.Value
                    Dim strCount As String = match2.Groups.Item("Count")?.Value
                    Dim Value As Single = 0
                    ' A group token keeps its outer parentheses, so they are stripped and the
                    ' inside is weighed by a recursive GetMass. An unknown symbol inside makes
                    ' that call return 0, so the group adds nothing instead of ending the whole
                    ' formula.
                    If strSymbol.StartsWith("(") Then
                        strSymbol = strSymbol.Substring(1, strSymbol.Length - 2)
                        Value = GetMass(strSymbol)
                    ElseIf Elements.Contains(strSymbol) Then
                        Value = AtomicMass(strSymbol)
                    Else
                        ' An unrecognised symbol outside any group abandons the formula and
                        ' returns 0, discarding parts already summed.
                        Return 0
                    End If
                    If Not String.IsNullOrEmpty(strCount) Then Value *= CSng(strCount)
                    SubTotal += Value
                Next
                ' A missing multiplier counts as 1; otherwise Val converts it. For example, "4NH3"
                ' gives 4 × (14.00674 + 3 × 1.00794) ≈ 68.122.
                MolecularWeight += (If(String.IsNullOrEmpty(strN), 1, CSng(Val(strN)))) * SubTotal
            Next
            Return MolecularWeight
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Fills the shared table with one mass per element symbol, then derives Elements from its
    ''' keys. Elements is assigned only after every Add has succeeded.
    ''' </summary>
    Private Sub SetAtomicMass()
        Try
            ' Add throws on a duplicate key, so each symbol may appear only once; such an
            ' exception is reported through ErrMsg.
            AtomicMass = New Dictionary(Of String, Single)(ELEMENT_COUNT)
            AtomicMass.Add("H", 1.00794F)
            AtomicMass.Add("He", 4.002602F)
            AtomicMass.Add("Li", 6.941F)
            AtomicMass.Add("Be", 9.012182F)
            AtomicMass.Add("B", 10.811F)
            AtomicMass.Add("C", 12.011F)
            AtomicMass.Add("N", 14.00674F)
            AtomicMass.Add("O", 15.9994F)
            AtomicMass.Add("F", 18.998404F)
            AtomicMass.Add("Ne", 20.1797F)
            AtomicMass.Add("Na", 22.989767F)
            AtomicMass.Add("Mg", 24.305F)
            AtomicMass.Add("Al", 26.981539F)
            AtomicMass.Add("Si", 28.0855F)
            AtomicMass.Add("P", 30.973763F)
            AtomicMass.Add("S", 32.066F)
            AtomicMass.Add("Cl", 35.4527F)
            AtomicMass.Add("Ar", 39.948F)
            AtomicMass.Add("K", 39.0983F)
            AtomicMass.Add("Ca", 40.078F)
            AtomicMass.Add("Sc", 44.95591F)
            AtomicMass.Add("Ti", 47.88F)
            AtomicMass.Add("V", 50.9415F)
            AtomicMass.Add("Cr", 51.9961F)
            AtomicMass.Add("Mn", 54.93805F)
            AtomicMass.Add("Fe", 55.847F)
            AtomicMass.Add("Co", 58.9332F)
            AtomicMass.Add("Ni", 58.69F)
            AtomicMass.Add("Cu", 63.546F)
            AtomicMass.Add("Zn", 65.39F)
            AtomicMass.Add("Ga", 69.723F)
            AtomicMass.Add("Ge", 72.61F)
            AtomicMass.Add("As", 74.92159F)
            AtomicMass.Add("Se", 78.96F)
            AtomicMass.Add("Br", 79.904F)
            AtomicMass.Add("Kr", 83.8F)
            AtomicMass.Add("Rb", 85.4678F)
            AtomicMass.Add("Sr", 87.62F)
            AtomicMass.Add("Y", 88.90585F)
            AtomicMass.Add("Zr", 91.224F)
            AtomicMass.Add("Nb", 92.90638F)
            AtomicMass.Add("Mo", 95.94F)
            AtomicMass.Add("Tc", 98.9063F)
            AtomicMass.Add("Ru", 101.07F)
            AtomicMass.Add("Rh", 102.9055F)
            AtomicMass.Add("Pd", 106.42F)
            AtomicMass.Add("Ag", 107.8682F)
            AtomicMass.Add("Cd", 112.411F)
            AtomicMass.Add("In", 114.82F)
            AtomicMass.Add("Sn", 118.71F)
            AtomicMass.Add("Sb", 121.75F)
            AtomicMass.Add("Te", 127.6F)
            AtomicMass.Add("I", 126.90447F)
            AtomicMass.Add("Xe", 131.29F)
            AtomicMass.Add("Cs", 132.90543F)
            AtomicMass.Add("Ba", 137.327F)
            AtomicMass.Add("La", 138.9055F)
            AtomicMass.Add("Ce", 140.115F)
            AtomicMass.Add("Pr", 140.90765F)
            AtomicMass.Add("Nd", 144.24F)
            AtomicMass.Add("Pm", 146.9151F)
            AtomicMass.Add("Sm", 150.36F)
            AtomicMass.Add("Eu", 151.965F)
            AtomicMass.Add("Gd", 157.25F)
            AtomicMass.Add("Tb", 158.92534F)
            AtomicMass.Add("Dy", 162.5F)
            AtomicMass.Add("Ho", 164.93031F)
            AtomicMass.Add("Er", 167.26F)
            AtomicMass.Add("Tm", 168.9342F)
            AtomicMass.Add("Yb", 173.04F)
            AtomicMass.Add("Lu", 174.967F)
            AtomicMass.Add("Hf", 178.49F)
            AtomicMass.Add("Ta", 180.9479F)
            AtomicMass.Add("W", 183.85F)
            AtomicMass.Add("Re", 186.207F)
            AtomicMass.Add("Os", 190.2F)
            AtomicMass.Add("Ir", 192.22F)
            AtomicMass.Add("Pt", 195.08F)
            AtomicMass.Add("Au", 196.96654F)
            AtomicMass.Add("Hg", 200.59F)
            AtomicMass.Add("Tl", 204.3833F)
            AtomicMass.Add("Pb", 207.2F)
            AtomicMass.Add("Bi", 208.98038F)
            AtomicMass.Add("Po", 208.9824F)
            AtomicMass.Add("At", 209.9871F)
            AtomicMass.Add("Rn", 222.0176F)
            AtomicMass.Add("Fr", 223.0197F)
            AtomicMass.Add("Ra", 226.0254F)
            AtomicMass.Add("Ac", 227.0278F)
            AtomicMass.Add("Th", 232.0381F)
            AtomicMass.Add("Pa", 231.0359F)
            AtomicMass.Add("U", 238.0289F)
            AtomicMass.Add("Np", 237.0482F)
            AtomicMass.Add("Pu", 244.0642F)
            AtomicMass.Add("Am", 243.0614F)
            AtomicMass.Add("Cm", 247.0703F)
            AtomicMass.Add("Bk", 247.0703F)
            AtomicMass.Add("Cf", 251.0796F)
            AtomicMass.Add("Es", 252.0829F)
            AtomicMass.Add("Fm", 257.0951F)
            AtomicMass.Add("Md", 258.0986F)
            AtomicMass.Add("No", 259.1009F)
            AtomicMass.Add("Lr", 260.1053F)
            AtomicMass.Add("Rf", 261.1087F)
            AtomicMass.Add("Db", 262.1138F)
            AtomicMass.Add("Sg", 263.1182F)
            AtomicMass.Add("Bh", 262.1229F)
            AtomicMass.Add("Hs", 265.0F)
            AtomicMass.Add("Mt", 266.0F)
            AtomicMass.Add("Ds", 269.0F)
            AtomicMass.Add("Rg", 272.0F)
            AtomicMass.Add("Cn", 277.0F)
            AtomicMass.Add("Nh", 286.0F)
            AtomicMass.Add("Fl", 289.0F)
            AtomicMass.Add("Mc", 288.0F)
            AtomicMass.Add("Lv", 292.0F)
            AtomicMass.Add("Ts", 294.0F)
            AtomicMass.Add("Og", 294.0F)
            '
            Dim List = AtomicMass.Keys.ToList
            List.Sort()
            Elements = New ReadOnlyCollection(Of String)(List)
        Catch ex As Exception
            If _ErrMsg.ErrMsg(ex) Then Stop
        End Try
    End Sub
End Class
