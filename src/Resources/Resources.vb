Namespace My.Resources
    ''' <summary>
    ''' The texts embedded in the assembly.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        ''' <summary>
        ''' The VBA module that VBAIndent.AddMolecularWeightModule adds.
        ''' </summary>
        Friend ReadOnly Property MolecularWeightCalculator As String
            Get
                Using Reader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("MolecularWeightCalculator.txt"))
                    Return Reader.ReadToEnd()
                End Using
            End Get
        End Property
    End Module
End Namespace
