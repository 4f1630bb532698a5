''' <summary>
''' Protocol constants for the library's own messages: outer type 0, no request or response flags,
''' one error flag byte.
''' </summary>
Public Module TuTNet_MessageData
    Public Const Type As Integer = 0
    Public Const RequestFlagLength As Integer = 0
    Public Const ResponseFlagLength As Integer = 0
    Public Const ErrorFlagLength As Integer = 1
End Module
