Imports System.Security.Authentication
Imports LicenseClient.Proxy

Public NotInheritable Class ProxyStateNames

    ''' <summary>
    ''' Display names for proxy-use states, filled once in the constructor. The same dictionaries
    ''' serve both name lookup and reverse parsing, so each name must stay unique within its
    ''' dictionary.
    ''' </summary>
    Private _ProxyUseStateCache As Dictionary(Of AuthProxyConfig.UseProxyStates, String)
    Private _ProxyCredentialUseStateCache As Dictionary(Of AuthProxyConfig.UseCredentialsStates, String)

    Public Sub New()
        _initializeProxyUseStateCache()
        _initializeProxyCredentialStateCache()
    End Sub

    Private Sub _initializeProxyUseStateCache()
        _ProxyUseStateCache = New Dictionary(Of AuthProxyConfig.UseProxyStates, String)
        With _ProxyUseStateCache
            .Add(AuthProxyConfig.UseProxyStates.Use, "Use a proxy")
            .Add(AuthProxyConfig.UseProxyStates.DONT_Use, "Don't use a proxy")
            .Add(AuthProxyConfig.UseProxyStates.ASK, "Ask each time")
        End With
    End Sub

    Private Sub _initializeProxyCredentialStateCache()
        _ProxyCredentialUseStateCache = New Dictionary(Of AuthProxyConfig.UseCredentialsStates, String)
        With _ProxyCredentialUseStateCache
            .Add(AuthProxyConfig.UseCredentialsStates.CredentialsNotSet, "Credentials not set")
            .Add(AuthProxyConfig.UseCredentialsStates.DONT_Save, "Don't save credentials")
            .Add(AuthProxyConfig.UseCredentialsStates.Save, "Save credentials")
            .Add(AuthProxyConfig.UseCredentialsStates.NotApplicable, "Not applicable")
        End With
    End Sub

    Public Function GetProxyStateName(useProxyState As AuthProxyConfig.UseProxyStates) As String
        ' The dictionary indexer throws KeyNotFoundException for any enum value not added in the
        ' initializer.
        Return _ProxyUseStateCache(useProxyState)
    End Function

    Public Function GetCredentialsStateName(useProxyCredentialState As AuthProxyConfig.UseCredentialsStates) As String
        Return _ProxyCredentialUseStateCache(useProxyCredentialState)
    End Function

    ''' <summary>
    ''' Parsing is a reverse lookup; for example, "Ask each time" returns UseProxyStates.ASK.
    ''' </summary>
    Public Function ParseProxyState(value As String) As AuthProxyConfig.UseProxyStates
        Return _getKeyTypeFromValString(_ProxyUseStateCache, value)
    End Function

    Public Function ParseCredentialsState(value As String) As AuthProxyConfig.UseCredentialsStates
        Return _getKeyTypeFromValString(_ProxyCredentialUseStateCache, value)
    End Function

    ''' <summary>
    ''' Scans the entries in order and returns the key of the first one whose display string equals
    ''' valueIn. When nothing matches, FirstOrDefault yields a default pair, so the result is the
    ''' enum's default value rather than an error.
    ''' </summary>
    Private Function _getKeyTypeFromValString(Of KeyType)(dicIn As Dictionary(Of KeyType, String), valueIn As String) As KeyType
        Return dicIn.FirstOrDefault(Function(kvp) kvp.Value = valueIn).Key
    End Function

End Class
