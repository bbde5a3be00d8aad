''' <summary>
''' Lazily builds one ResourceManager for this assembly on the first GetResourceManager call and
''' returns that cached instance afterwards. It also holds a culture value that callers read and set
''' through the accessor pair.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.Microsoft.VisualBasic.HideModuleName(), _
 Global.System.Diagnostics.DebuggerNonUserCode()> _
Friend Module Resources

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            ' The base name comes from ResourceStrings by its numeric key, and lookups run against
            ' the assembly that contains this module.
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(ResourceStrings.GetString(-6197403), GetType(Resources).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        ' Returns Nothing until SetResourceCulture has been called.
        Return resourceCulture
    End Function

    Friend Sub SetResourceCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub

End Module
