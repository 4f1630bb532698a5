' Checks that files and assemblies carry expected signatures. TestFile requires an existing file
' that passes WinVerifyTrust and whose signing certificate matches a fixed public key, hash,
' expiry and subject. TestStrongName verifies an assembly's strong-name signature through the CLR
' and matches its key and token against a caller-supplied list. TestExecutingAssembly confirms
' that the executing assembly is the entry assembly and hands that assembly back.
Imports System.Security.Cryptography.X509Certificates
Imports System.Reflection
Imports System.Runtime.InteropServices

Module SignatureTester
    ''' <summary>
    ''' Returns zero when the file's signature is trusted.
    ''' </summary>
    Private Declare Function WinVerifyTrust Lib "wintrust.dll" (hwnd As IntPtr, ByRef pgActionID As Guid, pWVTData As IntPtr) As Integer

    ''' <summary>
    ''' Builds the unmanaged structures by hand, with offsets that scale with the pointer size p. On
    ''' 64-bit, p = 8 gives a 32-byte file info block and an 88-byte data block with the file info
    ''' pointer at offset 40; on 32-bit the figures are 16, 52 and 24.
    ''' </summary>
    Private Function VerifyAuthenticode(path As String) As Boolean
        Dim p As Integer = IntPtr.Size
        Dim fileInfoSize As Integer = 4 * p
        Dim dataSize As Integer = If(p = 8, 88, 52)
        Dim filePath As IntPtr = Marshal.StringToHGlobalUni(path)
        Dim fileInfo As IntPtr = Marshal.AllocHGlobal(fileInfoSize)
        Dim data As IntPtr = Marshal.AllocHGlobal(dataSize)
        Try
            ' Both blocks are zeroed so that every field not written below stays zero.
            For i As Integer = 0 To fileInfoSize - 1
                Marshal.WriteByte(fileInfo, i, 0)
            Next
            For i As Integer = 0 To dataSize - 1
                Marshal.WriteByte(data, i, 0)
            Next
            ' WINTRUST_FILE_INFO
            Marshal.WriteInt32(fileInfo, 0, fileInfoSize)
            ' The path pointer follows the 4-byte size field, padded to pointer width.
            Marshal.WriteIntPtr(fileInfo, p, filePath)
            ' WINTRUST_DATA: no UI, no revocation check, file choice
            Marshal.WriteInt32(data, 0, dataSize)
            Marshal.WriteInt32(data, 3 * p, 2)
            Marshal.WriteInt32(data, 3 * p + 8, 1)
            Marshal.WriteIntPtr(data, If(p = 8, 40, 24), fileInfo)
            Dim action As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")
            ' Any nonzero result, whether a trust failure or an error, yields False.
            Return WinVerifyTrust(IntPtr.Zero, action, data) = 0
        Finally
            Marshal.FreeHGlobal(data)
            Marshal.FreeHGlobal(fileInfo)
            Marshal.FreeHGlobal(filePath)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the file exists, passes WinVerifyTrust and its signer certificate
    ''' matches each fixed value below.
    ''' </summary>
    Friend Function TestFile(path As String) As Boolean
        Try
            ' Test File Exists
            Dim fileInfo As New IO.FileInfo(path)
            If fileInfo.Exists = False Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Dim test As X509Certificate
        Try
            ' Authenticode trust is checked before the certificate is read.
            If Not VerifyAuthenticode(path) Then
                Return False
            End If
            test = X509Certificate.CreateFromSignedFile(path) ' if not signed an exception will be thrown
        Catch ex As Exception
            Return False
        End Try

        ' Test Static Values -> If One is wrong then everything is wrong
        If Converter.ByteToBase64(test.GetPublicKey) <> "MIICCgKCAgEAuNy1Y69Nzu4pBq5rXrT271Diyb9iw0GB18AWayi+LR9WHp8SOMqaYFyPs4Yai5QrJI86HAbb5fMd89yMA3GexJN2LjwS6meF11Wn/Aqam1Ecrfotuo+St8XkdWtGjvg4mh/nKvaekbxbSBuqUPjxGmgip8Xogg16/FBYVp0sz+3e8XOqbQkBYIK+HOsGXbDIqAr3bC0uQ9fQkregVtZWKqryZLgOihrfdsIpUhrDU65m+p5tB7rVoXa0lsF+cExlOip2Td8XEew181JE8sPdvibj4rIgwqld5Oi7+eGtDkrPKcdHviogetzM2GrJ23sTQg1qkJx+d+iYwVqXJW8wzGKci8jBSyQCTJLnnlmb+I2bJ1lMnkFrp0EYuuGa8lEYuHsKMYbgWYrLphQcrtZRyMfg1GAPCoPR8eCmWToTXMeV5DZJib0bgYQR5NPxAQ2CKvyc+taYiiFvmdvx/MNpZmz5GSOPcGza59ICFCPj0ffuqpUiYyoJPPm3129usb/m6DRBJ02NkiStuL/988XPh/fXJESE7Sp+dkDatE751kP6s7h5+cnqIhAMkP8aHXf6NcWa+U3Wz8Z8iKOH7o0GseurESzJdfB4Z3m6VYzMyH1Tku7GeL+7/gF/1VBI46pvpO+4Sb1EJlJWPJ2FbyqX3w3vlRzSHXw7tYZWClMycQUCAwEAAQ==" Then
            Return False
        End If
        If Converter.ByteToBase64(test.GetCertHash) <> "C2n1VEENZgVp3iqlubA6wvQY22Q=" Then
            Return False
        End If
        ' The expiry string is in local time, so it is converted to UTC before comparing with a
        ' fixed UTC instant.
        If Date.Parse(test.GetExpirationDateString.ToString).ToUniversalTime <> New Date(2026, 3, 20, 23, 59, 59, DateTimeKind.Utc) Then
            Return False
        End If

        ' The subject must match character for character, including the order of its fields.
        If test.Subject <> "CN=ElsaTec GmbH Beratung - Vertrieb - Software - Schulun, O=ElsaTec GmbH Beratung - Vertrieb - Software - Schulun, S=Brandenburg, C=DE" Then
            Return False
        End If

        Return True
    End Function

    Friend Structure StrongNameKeys
        Dim publicKey As String
        Dim publicKeyToken As String
    End Structure
    ''' <summary>
    ''' Returns True when the assembly's strong-name signature verifies and its public key and token
    ''' together match one entry of keys; an empty keys array always fails.
    ''' </summary>
    Friend Function TestStrongName(dll As Reflection.Assembly, keys As StrongNameKeys()) As Boolean
        Dim hr As Integer
        Dim fWasVerified As Boolean

        Dim sn As IClrStrongName = CType(System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeInterfaceAsObject(New Guid("B79B0ACD-F5CD-409b-B5A5-A16244610B92"), New Guid("9FD93CCF-3280-4391-B3A9-96E1CDE77C8D")), IClrStrongName)
        ' Forces verification of the file at Location; a nonzero HRESULT is printed and causes
        ' failure.
        hr = sn.StrongNameSignatureVerificationEx(dll.Location, True, fWasVerified)
        If hr <> 0 Then
            Console.WriteLine(String.Format("validSN={0}", hr))
            Return False
        End If

        ' Keys are compared as Base64 text, so the entries in keys must be Base64 too.
        Dim dllPublicKey As String = Converter.ByteToBase64(dll.GetName.GetPublicKey)
        Dim dllPublicKeyToken As String = Converter.ByteToBase64(dll.GetName.GetPublicKeyToken)

        For Each key As StrongNameKeys In keys
            ' The key and the token must both match within the same entry.
            If dllPublicKey = key.publicKey And dllPublicKeyToken = key.publicKeyToken Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Returns True when the entry and executing assemblies share both CodeBase and Location. Only
    ''' then is dll set to the entry assembly; otherwise it keeps its earlier value.
    ''' </summary>
    Friend Function TestExecutingAssembly(ByRef dll As Reflection.Assembly) As Boolean
        Dim entry As Assembly = Reflection.Assembly.GetEntryAssembly
        Dim execute As Assembly = Reflection.Assembly.GetExecutingAssembly

        If entry.CodeBase <> execute.CodeBase Then
            Return False
        End If

        If entry.Location <> execute.Location Then
            Return False
        End If

        dll = entry
        Return True
    End Function
End Module
