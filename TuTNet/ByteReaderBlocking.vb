' Concrete reader that keeps the base byte-by-byte reading unchanged.
Imports TuTNet.Contracts

Public Class ByteReaderBlocking
    Inherits ByteReaderBase

    Public Sub New(stream As BaseProtocolStream)
        MyBase.New(stream)
    End Sub

End Class
