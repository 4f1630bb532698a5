Imports System.Configuration

Namespace LicenseClient.Proxy

    ''' <summary>The proxy section of the program's .exe.config.</summary>
    Public NotInheritable Class AuthProxyConfig
        Inherits ConfigurationSection

        Public Enum UseProxyStates
            Use
            DONT_Use
            ASK
        End Enum

        Public Enum UseCredentialsStates
            CredentialsNotSet
            DONT_Save
            Save
            NotApplicable
        End Enum

        <ConfigurationProperty("useProxy", DefaultValue:=UseProxyStates.DONT_Use)>
        Public Property UseProxy As UseProxyStates
            Get
                Return CType(Me("useProxy"), UseProxyStates)
            End Get
            Set(value As UseProxyStates)
                Me("useProxy") = value
            End Set
        End Property

        <ConfigurationProperty("useCredentials", DefaultValue:=UseCredentialsStates.CredentialsNotSet)>
        Public Property UseCredentials As UseCredentialsStates
            Get
                Return CType(Me("useCredentials"), UseCredentialsStates)
            End Get
            Set(value As UseCredentialsStates)
                Me("useCredentials") = value
            End Set
        End Property

        <ConfigurationProperty("proxyURI", IsRequired:=True)>
        Public Property ProxyURI As Uri
            Get
                Return CType(Me("proxyURI"), Uri)
            End Get
            Set(value As Uri)
                Me("proxyURI") = value
            End Set
        End Property

        <ConfigurationProperty("userName", DefaultValue:="")>
        Public Property UserName As String
            Get
                Return CStr(Me("userName"))
            End Get
            Set(value As String)
                Me("userName") = value
            End Set
        End Property

        ''' <summary>Encrypted by ProxyCipher.</summary>
        <ConfigurationProperty("password", DefaultValue:="")>
        Public Property Password As String
            Get
                Return CStr(Me("password"))
            End Get
            Set(value As String)
                Me("password") = value
            End Set
        End Property
    End Class

    Friend Module AuthProxyConstants
        Friend Const ConstProductAuthenticationConfiguration As String = "authProxyConfig"
        Friend Const ConstTitleError As String = "Error"
        Friend Const ConstErrorLocalFileCorrupt As String = "The local configuration file is corrupt: it has no proxy section."
        Friend Const ConstErrorNotWellFormedURI As String = "The proxy address is not a well-formed URI."
    End Module

End Namespace
