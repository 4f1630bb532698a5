Friend Interface IKeyDeriver
    Function Separator() As Char
    Function ComputeSignature(value As String) As String
End Interface

Friend Interface IHashSigner
    Function Separator() As Char
    Function VerifySignature(value As String, signature As String) As Boolean
End Interface

Friend Interface IHmacSigner
    Inherits IKeyDeriver, IHashSigner
End Interface

Friend Interface IPrimaryReader
    Function ReadNext(value As String, ByRef failure As ChainedException) As String
End Interface

Friend Interface ISecondaryReader
    Function ReadPrevious(value As String, ByRef failure As ChainedException) As String
End Interface

Friend Interface ISelector
    Function ReadEncoded(value As String) As String
    Function Matches(plainText As String, encrypted As String) As Boolean
End Interface

Friend Interface IReaderHost
    Function ReadNext(value As String, ByRef failure As ChainedException) As String
    Function ReadPrevious(value As String, ByRef failure As ChainedException) As String
End Interface
