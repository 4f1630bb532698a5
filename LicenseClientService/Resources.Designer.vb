Imports System.Globalization
Imports System.Resources

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module Resources

    Private m_ResourceManager As ResourceManager
    Private m_Culture As CultureInfo

    Friend Function GetResourceManager() As ResourceManager
        If Object.ReferenceEquals(m_ResourceManager, Nothing) Then
            m_ResourceManager = New ResourceManager(StringTable.axx(1223371191), GetType(Resources).Assembly)
        End If
        Return m_ResourceManager
    End Function

    Friend Function GetCulture() As CultureInfo
        Return m_Culture
    End Function

    Friend Sub SetCulture(ByVal culture As CultureInfo)
        m_Culture = culture
    End Sub

End Module
