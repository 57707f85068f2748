' Defines the assembly title and description as constants and applies them as assembly attributes.
' They are read back at run time from the assembly that contains NP; a missing attribute yields
' Nothing.
Imports System.Reflection

<Assembly: AssemblyTitle(MAssembly.AssemblyTitle)>
<Assembly: AssemblyDescription(MAssembly.AssemblyDescription)>

Module MAssembly
    Public Const GuidPrefix As String = "AAA00961-AA05-AA92-AAAA-000000000"

    Public Const AssemblyTitle As String = "Office Programming Helper Indent VB Code"
    Public Const AssemblyDescription As String = "Office Programming Helper Indent VB Code, add lines numbers & errors handlers, expose some .Net features"

    Public Function GetAssemblyTitle() As String

        Dim vType = GetType(AssemblyTitleAttribute)

        ' SingleOrDefault gives Nothing when no title attribute exists, and the next line passes
        ' that through as a Nothing result.
        Dim attribute = CType(GetType(NP).Assembly.GetCustomAttributes(vType, False).SingleOrDefault(), AssemblyTitleAttribute)

        Return If(attribute Is Nothing, Nothing, attribute.Title)

    End Function

    Public Function GetAssemblyDescription() As String

        Dim vType = GetType(AssemblyDescriptionAttribute)

        Dim attribute = CType(GetType(NP).Assembly.GetCustomAttributes(vType, False).SingleOrDefault, AssemblyDescriptionAttribute)

        Return If(attribute Is Nothing, Nothing, attribute.Description)

    End Function

End Module
