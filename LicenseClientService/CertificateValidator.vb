' Runs identity checks on a signed file and on assemblies. A file passes only if its signing
' certificate matches a fixed public key, hash, subject and expiry. The entry assembly passes only
' if it is the assembly now executing. An assembly passes the publisher check only if strong-name
' verification returns success and its public key and token match one of the given pairs. Each
' check returns False when a step fails, and the file check also swallows exceptions.
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates

Friend Module CertificateValidator

    ''' <summary>
    ''' Any exception while probing the file or reading its signing certificate yields False. The
    ''' certificate fields are then compared in order, stopping at the first mismatch.
    ''' </summary>
    Friend Function IsSignedFileValid(ByVal file_path As String) As Boolean
        Try
            If Not (New IO.FileInfo(file_path)).Exists Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Dim cert As X509Certificate
        Try
            cert = X509Certificate.CreateFromSignedFile(file_path)
        Catch ex As Exception
            Return False
        End Try

        If ConfigProvider.Transcode(cert.GetPublicKey()) <> StringTable.Get(1223376577) Then
            Return False
        ElseIf ConfigProvider.Transcode(cert.GetCertHash()) <> StringTable.Get(1223375640) Then
            Return False
        Else
            ' The expiry string is in local time, so it is parsed and converted to UTC before an
            ' exact equality test. A certificate with any other expiry fails, even a later one.
            Dim expiry As DateTime = DateTime.Parse(cert.GetExpirationDateString()).ToUniversalTime()
            Dim expected As New DateTime(2026, 3, 20, 23, 59, 59, DateTimeKind.Utc)
            If DateTime.Compare(expiry, expected) <> 0 Then
                Return False
            ElseIf cert.Subject <> StringTable.Get(1223375867) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Requires the entry and executing assemblies to share both CodeBase and Location. Only on
    ''' success is asm set to the entry assembly; otherwise the caller's value is left unchanged.
    ''' </summary>
    Friend Function IsEntryAssemblyTrusted(ByRef asm As Assembly) As Boolean
        Dim entry As Assembly = Assembly.GetEntryAssembly()
        Dim executing As Assembly = Assembly.GetExecutingAssembly()
        If entry.CodeBase <> executing.CodeBase Then
            Return False
        ElseIf entry.Location <> executing.Location Then
            Return False
        Else
            asm = entry
            Return True
        End If
    End Function

    Friend Function IsKnownPublisher(ByVal asm As Assembly, ByVal keys As PublisherKey()) As Boolean
        Dim verified As Boolean
        ' Gets a verifier object from the runtime by the two GUIDs and runs it on the file at
        ' asm.Location. Only the returned HRESULT is examined here: any nonzero value is printed
        ' and rejects the assembly.
        Dim hr As Integer = CType(System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeInterfaceAsObject(New Guid(StringTable.Get(1223375466)), New Guid(StringTable.Get(1223375453))), IStrongNameVerifier).VerifySignature(asm.Location, True, verified)
        If hr <> 0 Then
            Console.WriteLine(String.Format(StringTable.Get(1223375408), hr))
            Return False
        End If

        Dim publicKey As String = ConfigProvider.Transcode(asm.GetName().GetPublicKey())
        Dim publicKeyToken As String = ConfigProvider.Transcode(asm.GetName().GetPublicKeyToken())
        ' The full public key and its token must both match the same entry, so an empty keys array
        ' yields False.
        For Each key As PublisherKey In keys
            If publicKey = key.PublicKey And publicKeyToken = key.PublicKeyToken Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' One accepted pair, compared as transcoded strings against an assembly's public key and key
    ''' token.
    ''' </summary>
    Friend Structure PublisherKey
        Public PublicKey As String
        Public PublicKeyToken As String
    End Structure

End Module
