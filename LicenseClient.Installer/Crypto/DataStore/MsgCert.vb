Imports System.Security.Cryptography.X509Certificates

Namespace Crypto.DataStore

    Friend Class MsgCert

        ''' <summary>
        ''' Immutable after construction: each ReadOnly auto-property is set once through its
        ''' backing field in the constructor. MsgCert_Serializer uses OwnerKey as the password of
        ''' Owner's PFX export and LoggerKey as the logger's SymCryptoProvider key.
        ''' </summary>
        Friend ReadOnly Property Owner As X509Certificate2
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property Targets As X509Certificate2Collection
        Friend ReadOnly Property ProgramID As ID
        Friend ReadOnly Property LoggerKey As Byte()

        Friend Sub New(owner As X509Certificate2, ownerKey As String, targets As X509Certificate2Collection, programID As ID, loggerKey As Byte())
            Me._Owner = owner
            Me._OwnerKey = ownerKey
            Me._Targets = targets
            Me._ProgramID = programID
            Me._LoggerKey = loggerKey
        End Sub

    End Class

End Namespace
