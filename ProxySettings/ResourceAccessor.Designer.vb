Imports System.Globalization
Imports System.Resources

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module ResourceAccessor

    Private resourceMan As ResourceManager

    Private resourceCulture As CultureInfo

    Friend Function GetResourceManager() As ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            resourceMan = New ResourceManager("Resources", GetType(ResourceAccessor).Assembly)
        End If
        Return resourceMan
    End Function

    Friend Function GetResourceCulture() As CultureInfo
        Return resourceCulture
    End Function

    Friend Sub SetResourceCulture(value As CultureInfo)
        resourceCulture = value
    End Sub
End Module
