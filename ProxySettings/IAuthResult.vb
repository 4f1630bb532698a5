''' <summary>
''' Contract for an authentication outcome: validity, an untyped payload, and resetting.
''' </summary>
Friend Interface IAuthResult
    Function IsValid() As Boolean
    Function GetPayload() As Object
    Sub Reset()
End Interface
