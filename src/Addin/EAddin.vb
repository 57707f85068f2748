' Bit-flag values identify host kinds, each a distinct power of two, so a combined value holds
' several hosts at once. The composite masks below join them with Or, and testing (value And mask)
' <> 0 tells whether a value falls in a group.
Namespace Addin
    <Runtime.InteropServices.ComVisible(False)>
    Public Enum EAddin
        None = 0
        ActiveXControl = 1
        Access = 2
        Excel = 4
        Word = 8
        FrontPage = 16
        InfoPath = 32
        MSProject = 64
        OneNote = 128
        Outlook = 256
        PowerPoint = 512
        Publisher = 1024
        Visio = 2048
        VBAx86 = 4096
        VBAx64 = 8192
        VB6 = 32768
        VisualBasicCustomTool = 65536
        CSharpCustomTool = 131072
        DisabledItems = 262144
        ''' <summary>
        ''' Every Office host bit except Outlook; OfficeAddins adds Outlook back.
        ''' </summary>
        OfficeAddinsNoOutlook = Access Or Excel Or Word Or FrontPage Or InfoPath Or MSProject Or OneNote Or PowerPoint Or Publisher Or Visio
        OfficeAddins = OfficeAddinsNoOutlook Or Outlook
        VBA = VBAx86 Or VBAx64
        ''' <summary>
        ''' ActiveXControl, the custom tools and DisabledItems lie outside this mask.
        ''' </summary>
        AnyAddin = OfficeAddins Or VBA Or VB6
        CustomTools = VisualBasicCustomTool Or CSharpCustomTool
    End Enum
End Namespace
