Namespace Addin
    ''' <summary>
    ''' The hosts that load the class as an add-in; Extensions.GetAddins expands the group values.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    <Runtime.InteropServices.ComVisible(False)>
    Public Class ClassAddinAttribute
        Inherits Attribute

        Public ReadOnly Property Addin As EAddin

        Public Sub New(ByVal Addin As EAddin)
            Me.Addin = Addin
        End Sub
    End Class
End Namespace
