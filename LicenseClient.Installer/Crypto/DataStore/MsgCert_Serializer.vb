Imports LicenseClient.Installer.Crypto.ExLogger
Imports LicenseClient.Installer.Crypto.Core
Imports System.Security.Cryptography.X509Certificates

Namespace Crypto.DataStore

    Friend Class MsgCert_Serializer
        Inherits Serializer(Of MsgCert)

        Private _Logger As LoggerExceptionGenerator

        ''' <summary>
        ''' Tag layout: 0 ProgramID, 1 owner certificate as PFX protected by OwnerKey, 2 OwnerKey, 3
        ''' target certificates as PFX, 4 logger key. FillTagArray writes the same slots.
        ''' </summary>
        Protected Overrides Function FromTagArray(tags As TagBase()) As MsgCert

            Dim loggerKey As Byte() = TagEditor.GetBytes(TagEditor.CastTag(Of TagSimple)(tags, 4))
            ' Reading has a side effect: the logger given to the constructor is initialized with a
            ' provider from tag 4 before the other tags are read. A key that is not 32 bytes
            ' throws here.
            _Logger.Init(New SymCryptoProvider(loggerKey))
            ' The owner key is read before the owner certificate because it is the password for
            ' the PFX in tag 1.
            Dim ownerKey As String = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 2))

            Dim targets As New X509Certificate2Collection
            targets.Import(TagEditor.GetBytes(TagEditor.CastTag(Of TagSimple)(tags, 3)))

            Return New MsgCert(
                                New X509Certificate2(TagEditor.GetBytes(TagEditor.CastTag(Of TagSimple)(tags, 1)), ownerKey), 'Owner
                                ownerKey, 'Key
                                targets, 'Targets
                                New ID(TagEditor.CastTag(Of TagSimple)(tags, 0)), 'ProgramID
                                loggerKey)
        End Function

        Protected Overrides Sub FillTagArray(item As MsgCert, ByRef tags As TagBase())
            tags(0) = item.ProgramID.ToTag()
            tags(1) = TagEditor.Generate(item.Owner.Export(X509ContentType.Pfx, item.OwnerKey))
            tags(2) = TagEditor.Generate(item.OwnerKey)
            tags(3) = TagEditor.Generate(item.Targets.Export(X509ContentType.Pfx))
            tags(4) = TagEditor.Generate(item.LoggerKey)
        End Sub

        Friend Sub New(ByRef logger As LoggerExceptionGenerator)
            ' The 5 matches the tag indices 0 to 4 that both methods use.
            MyBase.New(5)
            _Logger = logger
        End Sub

    End Class

End Namespace
