''' <summary>The runtime's strong-name check: a non-zero HRESULT is a failure; verified tells whether the signature held.</summary>
Friend Interface IStrongNameVerifier
    Function VerifySignature(filePath As String, forceVerification As Boolean, ByRef verified As Boolean) As Integer
End Interface
