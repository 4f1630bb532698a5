' Base for stores whose keyed payload is a string array. Its constructor sets up key material from
' a transcoded string-table entry. It also defines two key parameter sets, a certificate slot, and
' the status and error types that subclasses use when checking files.
Imports System.Security.Cryptography.X509Certificates

Friend MustInherit Class StoreBase
    Inherits KeyedPayloadBase(Of String())

    ''' <summary>
    ''' The sets cover adjacent ranges: the primary one starts at 0 with length 5, ending where the
    ''' secondary one starts at 5 with length 6. The two differ only in that range and in Padding.
    ''' </summary>
    Protected PrimaryParams As KeyParams = New KeyParams With {.Offset = 0, .Length = 5, .KeySize = 32, .BlockSize = 8, .Padding = 0, .Rounds = 8}
    Protected SecondaryParams As KeyParams = New KeyParams With {.Offset = 5, .Length = 6, .KeySize = 32, .BlockSize = 8, .Padding = 8, .Rounds = 8}
    ''' <summary>
    ''' Stays Nothing until a subclass assigns it.
    ''' </summary>
    Protected Certificate As X509Certificate2 = Nothing

    Protected Sub New()
        KeySource = New KeyMaterial(ConfigProvider.Transcode(StringTable.Get(1223385586)))
    End Sub

    Protected Structure KeyParams
        Public Offset As Integer
        Public Length As Integer
        Public KeySize As Integer
        Public BlockSize As Integer
        Public Padding As Integer
        Public Rounds As Integer
    End Structure

    Protected Structure FileEntry
        Public Status As FileEntry.FileStatus
        Public Directory As IO.DirectoryInfo
        Public Hash As Byte()
        Public Signer As X509Certificate2
        Public FileName As String
        Public [Error] As LicenseException

        Public Enum FileStatus As Byte
            unknown = 0
            original = 1
            tolerated = 2
            newTolerated = 3
            err = 4
            errFileNotFound = 5
        End Enum
    End Structure

    ''' <summary>
    ''' Values combine with bitwise Or; for example, fileNotFound Or keyMismatch is 6, and noErr
    ''' means no flag is set.
    ''' </summary>
    <Flags()>
    Protected Enum ErrorFlags As Byte
        noErr = 0
        err = 1
        fileNotFound = 2
        keyMismatch = 4
    End Enum
End Class
