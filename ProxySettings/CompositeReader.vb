Friend NotInheritable Class CompositeReader
    Inherits AesCipherBase
    Implements IReaderHost, IHmacSigner

    Private primaryReader As IPrimaryReader
    Private secondaryReader As ISecondaryReader
    Private signer As IHmacSigner
    Private selector As ISelector

    ''' <summary>
    ''' Every part shares the base cipher and one signer, so signatures from ReadString verify in
    ''' CompareKeys.
    ''' </summary>
    Friend Sub New(ByVal key As Byte())
        MyBase.New(key)
        signer = New HmacSigner(_cipher)
        Dim encryptor As New ConfigEncryptor(_cipher, signer)
        primaryReader = encryptor
        Dim decryptor As New ConfigDecryptor(_cipher, signer)
        secondaryReader = decryptor
        ' The validator gets the same encryptor and decryptor instances that serve ReadNext and
        ' ReadPrevious.
        selector = New ProxyCredentialValidator(encryptor, decryptor)
    End Sub

    Friend Function ReadChar() As Char Implements IKeyDeriver.Separator, IHashSigner.Separator
        ' DirectCast throws InvalidCastException if the signer does not also implement
        ' IKeyDeriver.
        Return DirectCast(signer, IKeyDeriver).Separator()
    End Function

    Friend Function ReadString(ByVal value As String) As String Implements IKeyDeriver.ComputeSignature
        Return DirectCast(signer, IKeyDeriver).ComputeSignature(value)
    End Function

    Friend Function CompareKeys(ByVal value As String, ByVal signature As String) As Boolean Implements IHashSigner.VerifySignature
        Return DirectCast(signer, IHashSigner).VerifySignature(value, signature)
    End Function

    Friend Function Lookup(ByVal value As String) As String
        Return selector.ReadEncoded(value)
    End Function

    Friend Function IsMatch(ByVal value As String, ByVal other As String) As Boolean
        Return selector.Matches(value, other)
    End Function

    ''' <summary>
    ''' Failures come back through the ByRef argument, so callers must check it as well as the
    ''' result.
    ''' </summary>
    Friend Function ReadNext(ByVal value As String, ByRef failure As ChainedException) As String Implements IReaderHost.ReadNext
        Return primaryReader.ReadNext(value, failure)
    End Function

    Friend Function ReadPrevious(ByVal value As String, ByRef failure As ChainedException) As String Implements IReaderHost.ReadPrevious
        Return secondaryReader.ReadPrevious(value, failure)
    End Function
End Class
