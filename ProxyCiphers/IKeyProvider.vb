''' <summary>
''' Contracts for handing out a key store that reports usability, yields values, resets.
''' </summary>
Friend Interface IKeyProvider
    Function GetKeyStore() As IKeyStore
End Interface

Friend Interface IRefreshable
    Sub Refresh()
End Interface

Friend Interface IKeyStore
    Function IsUsable() As Boolean
    Function GetValue() As Object
    Sub Reset()
End Interface
