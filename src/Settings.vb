''' <summary>
''' Holds the program's options in two kinds: read-only fields with fixed initial values, and
''' user-scoped Boolean properties that ApplicationSettingsBase loads and saves through its string
''' indexer. One synchronized shared instance serves every caller, whether it is reached through
''' Default or through My.Settings, so a change made in one place is seen everywhere. Edits to the
''' properties persist only once Save is called on that instance.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.3.0.0"),
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' These are plain fields, not settings properties, so they are never loaded from or written to
    ''' the user's settings store, and their values come only from these initializers.
    ''' </summary>
    Public ReadOnly TabWidth As Integer = 4

    Public ReadOnly CompileRegex As Boolean = True

    Public ReadOnly AutoIndentInterval As Integer = 500
    Public ReadOnly AutoIndentAddLinesNumbers As EAdd = EAdd.IfUsedInCode
    Public ReadOnly AutoIndentAddErrorsHandlers As Boolean = False

    Public ReadOnly CodeExplorerAllow As Boolean = False
    Public ReadOnly CodeExplorerInterval As Integer = 1000

    ''' <summary>
    ''' Synchronized wraps the one shared instance so calls from several threads are serialized.
    ''' </summary>
    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()), Settings)

    ''' <summary>
    ''' Returns the same instance on every call, never a new one.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As Settings
        Get
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' User-scoped, so Save writes it per user; until a value is saved, reads fall back to the
    ''' "False" default.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute()>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property AutoIndent() As Boolean
        Get
            ' The indexer returns Object; CBool converts it to the declared type.
            Return CBool(Me("AutoIndent"))
        End Get
        Set(ByVal value As Boolean)
            ' Assigning changes only the in-memory value until Save is called on the instance.
            Me("AutoIndent") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute()>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property AddColons() As Boolean
        Get
            ' The string key must match the setting's property name, because the indexer throws
            ' SettingsPropertyNotFoundException for a name it does not know.
            Return CBool(Me("AddColons"))
        End Get
        Set(ByVal value As Boolean)
            Me("AddColons") = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike AutoIndent and AddColons, this property and AddLinesNumbers default to True.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute()>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.Configuration.DefaultSettingValueAttribute("True")>
    Public Property AddErrorsHandlers() As Boolean
        Get
            Return CBool(Me("AddErrorsHandlers"))
        End Get
        Set(ByVal value As Boolean)
            Me("AddErrorsHandlers") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute()>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.Configuration.DefaultSettingValueAttribute("True")>
    Public Property AddLinesNumbers() As Boolean
        Get
            Return CBool(Me("AddLinesNumbers"))
        End Get
        Set(ByVal value As Boolean)
            Me("AddLinesNumbers") = value
        End Set
    End Property
End Class

Namespace My
    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming MySettingsProperty.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.OfficeProgrammingHelper.Settings
            Get
                ' This is the same object as Settings.Default, so both ways of reaching the
                ' settings share one state.
                Return Global.OfficeProgrammingHelper.Settings.Default
            End Get
        End Property
    End Module
End Namespace
