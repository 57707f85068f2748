''' <summary>
''' A yes/no choice where True is -1, plus default and code-use options.
''' </summary>
Public Enum EAdd
    [False] = 0
    [True] = -1
    UseDefault = -2
    IfUsedInCode = -3
End Enum
