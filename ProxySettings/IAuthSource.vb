''' <summary>
''' Supplies an IAuthResult on request; implementations decide how it is obtained.
''' </summary>
Friend Interface IAuthSource
    Function GetAuthResult() As IAuthResult
End Interface
