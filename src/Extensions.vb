' Extension helpers for registration code. They read an assembly's version and file name and
' expand a type's ClassAddinAttribute values into concrete add-in targets. They also derive a
' ProgID, GUID string, display name and description from a type's attributes, falling back to its
' full name. GetAddinsTypes scans an assembly's exported types and yields the concrete ones that
' carry COM-related attributes. Most members pass exceptions to ErrMsg and return an empty string,
' False or an empty list instead of throwing. Option Compare Text makes the string equality tests
' in this module case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Module Extensions

    ''' <summary>
    ''' Puts Data on its own line followed by an empty line: a builder holding "abc" becomes "abc",
    ''' "x", "". If the builder already ends with a line break, the first AppendLine also adds an
    ''' empty line before Data.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AppendLineEx(str As System.Text.StringBuilder, Data As String)

        Try
            str.AppendLine()
            str.AppendLine(Data)
            str.AppendLine()


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

    <Extension>
    Public Function Version(vAssembly As System.Reflection.Assembly) As String

        Try
            Return vAssembly.GetName.Version.ToString


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Keeps only the file name part of Location and drops the folder.
    ''' </summary>
    <Extension>
    Public Function FileName(vAssembly As System.Reflection.Assembly) As String

        Try
            Return Path.GetFileName(vAssembly.Location)


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Expands each ClassAddinAttribute into add-in values. Group values are replaced by the lists
    ''' held in RegistrationHelper, VBAx64 adds both bitness entries, and any other value is added
    ''' as is. Duplicates are kept, so two overlapping groups give repeated entries.
    ''' </summary>
    <Extension>
    Public Function GetAddins(vType As Type) As IList(Of Addin.EAddin)

        Dim xAddins As New List(Of Addin.EAddin)

        Try
            ' The {} literal becomes an empty EAddin array, so callers get an empty list rather
            ' than Nothing. An exception inside the loop returns whatever was collected before it.
            If vType Is Nothing Then Return {}

            ' False means only attributes declared on this type itself are read, not inherited
            ' ones.
            Dim aAttributes = vType.GetCustomAttributes(False)
            If If(aAttributes?.Length, 0) = 0 Then Return {}

            Dim ClassAddinAttributes = aAttributes.OfType(Of Addin.ClassAddinAttribute)()
            If If(ClassAddinAttributes?.Count, 0) = 0 Then Return {}

            For Each ClassAddinAttribute As Addin.ClassAddinAttribute In ClassAddinAttributes

                Select Case ClassAddinAttribute.Addin

                    Case Addin.EAddin.OfficeAddins
                        xAddins.AddRange(RegistrationHelper.OfficeAddins)

                    Case Addin.EAddin.OfficeAddinsNoOutlook
                        xAddins.AddRange(RegistrationHelper.OfficeAddinsNoOutlook)

                    Case Addin.EAddin.AnyAddin
                        xAddins.AddRange(RegistrationHelper.AnyAddin)

                    Case Addin.EAddin.CustomTools
                        xAddins.AddRange(RegistrationHelper.CustomTools)

                    ' VBAx64 implies both entries, and the x86 entry is added first.
                    Case Addin.EAddin.VBAx64
                        xAddins.Add(Addin.EAddin.VBAx86)
                        xAddins.Add(Addin.EAddin.VBAx64)

                    Case Else
                        xAddins.Add(ClassAddinAttribute.Addin)
                End Select
            Next

        Catch ex As Exception
            If ErrMsg(ex) Then Stop

        End Try

        Return xAddins

    End Function

    ''' <summary>
    ''' Reads a property by name, first through component-model descriptors. If no descriptor has
    ''' that name, it falls back to a late-bound CallByName. A null object or any failure gives
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property Properties(ByVal ComponentObject As Object, ByVal propName As String) As Object
        Get
            If ComponentObject Is Nothing Then Return Nothing
            Dim descriptor As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(ComponentObject)(propName)
            If descriptor IsNot Nothing Then
                Try
                    Return descriptor.GetValue(ComponentObject)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Try
                    Return CallByName(ComponentObject, propName, CallType.Get)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the first attribute of type T on the type or its base types (inherit True), or
    ''' Nothing when there is none or the lookup throws. A type derived from Assembly is rejected
    ''' with an exception, which the outer handler logs before returning Nothing.
    ''' </summary>
    <Extension>
    Private Function GetAttribute(Of T As Attribute)(vType As Type) As T

        Try
            If GetType(Reflection.Assembly).IsAssignableFrom(vType) Then
                If DebugInVisualStudio() Then Stop
                Throw New ApplicationException("Parameter vType is Assembly")

            End If

            Try
                Dim aAttributes = vType.GetCustomAttributes(GetType(T), True)
                If aAttributes.Length = 0 Then Return Nothing

                Return CType(aAttributes(0), T)

            Catch ex As Exception
                Return Nothing
            End Try

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries three sources in order: the shared registration services, then a non-empty
    ''' ProgIdAttribute, then the full type name cut at the first space or comma. For example,
    ''' "NS.Tool" has neither and is returned whole.
    ''' </summary>
    <Extension()>
    Public Function GetProgId(vType As Type) As String

        If vType Is Nothing Then Return String.Empty

        ' Errors here are ignored silently so the attribute-based fallbacks still run.
        Try
            Return RegistrationHelper._RegistrationServices.GetProgIdForType(vType)

        Catch
        End Try

        Try
            Dim aAttributes = vType.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False)
            If aAttributes IsNot Nothing AndAlso aAttributes.Length > 0 Then

                Dim vProgIdAttribute = DirectCast(aAttributes(0), ProgIdAttribute)

                If Not String.IsNullOrEmpty(vProgIdAttribute.Value) Then
                    Return vProgIdAttribute.Value
                End If
            End If

            Dim val As String = vType.FullName
            Dim iPos = val.IndexOfAny({" "c, ","c})
            If iPos < 0 Then
                Return val
            Else
                Return val.Substring(0, iPos)
            End If

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Gives the type's GUID in upper case wrapped in braces.
    ''' </summary>
    <Extension()>
    Public Function GuidString(vType As Type) As String

        Try
            If vType Is Nothing Then Return String.Empty
            Return "{" + vType.GUID.ToString.ToUpper + "}"

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An attribute that is present but holds Nothing also falls back to FullName, because If()
    ''' treats Nothing as missing.
    ''' </summary>
    <Extension()>
    Public Function GetDisplayName(vType As Type) As String

        Try
            If vType Is Nothing Then Return String.Empty
            Return If(vType.GetAttribute(Of System.ComponentModel.DisplayNameAttribute)()?.DisplayName,
                      vType.FullName)

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same fallback rule as GetDisplayName, using DescriptionAttribute.
    ''' </summary>
    <Extension()>
    Public Function GetDescription(vType As Type) As String
        Try
            If vType Is Nothing Then Return String.Empty
            Return If(vType.GetAttribute(Of System.ComponentModel.DescriptionAttribute)()?.Description,
                      vType.FullName)


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' TypeFilter callback that compares an interface's namespace-qualified name with the criteria
    ''' text. Under Option Compare Text the match ignores case.
    ''' </summary>
    Private Function MyInterfaceFilter(ByVal typeObj As Type,
                                      ByVal criteriaObj As [Object]) As Boolean

        Try
            If typeObj.ToString() = criteriaObj.ToString() Then Return True
            Return False


        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when the type implements, directly or through a base type, an interface named
    ''' Extensibility.IDTExtensibility2. The match is by name, so the interface type itself is never
    ''' referenced. A null type throws, is logged and gives False.
    ''' </summary>
    <Extension()>
    Public Function IsIDTExtensibility(vType As Type) As Boolean

        Try
            Dim Filter As New System.Reflection.TypeFilter(AddressOf MyInterfaceFilter)

            Dim Value As String = "Extensibility.IDTExtensibility2"

            Dim val = vType.FindInterfaces(Filter, Value)
            If val Is Nothing Then Return False
            If val.Length = 0 Then Return False
            Return True

        Catch ex As Exception
            If ErrMsg(ex) Then Stop
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Find Types that have COM attributes (ComClass, ComVisible or ClassInterface), in specified Assembly.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Iterator Function GetAddinsTypes(vAssembly As System.Reflection.Assembly) As IEnumerable(Of Type)

        ' In an iterator, Return ends the sequence, so a null assembly yields no types.
        If vAssembly Is Nothing Then Return
        Dim vTypes = vAssembly.GetExportedTypes()
        If vTypes Is Nothing Then Return

        For Each vType In vTypes

            ' ClassInterfaceType.None is 0, so this attribute qualifies a type only when it is
            ' AutoDispatch or AutoDual. Attributes on base classes count as well.
            Dim iClassInterface As Integer = CInt(If(vType.GetAttribute(Of ClassInterfaceAttribute)()?.Value, ClassInterfaceType.None))

            Dim bComVisible As Boolean = If(vType.GetAttribute(Of ComVisibleAttribute)()?.Value, False)

            Dim bComClass = Not String.IsNullOrEmpty(vType.GetAttribute(Of Microsoft.VisualBasic.ComClassAttribute)()?.ClassID)

            ' Interfaces, abstract classes and open generic definitions are always skipped, even
            ' when they carry COM attributes.
            If vType.IsInterface OrElse vType.IsAbstract OrElse vType.IsGenericTypeDefinition Then
            ElseIf bComClass OrElse bComVisible OrElse iClassInterface <> 0 Then
                Yield vType
            ElseIf vType.IsIDTExtensibility Then
            End If

        Next

    End Function

End Module
