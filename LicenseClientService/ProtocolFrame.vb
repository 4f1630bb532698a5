''' <summary>
''' A frame that adds a length and a kind code to the name, source, target and body kept by the base
''' frame.
''' </summary>
Friend NotInheritable Class ProtocolFrame
    Inherits FrameBase

    Private _length As Integer
    Private _kind As FrameKind

    Friend Sub New(name As String, source As Header, target As Header, body As String, length As Integer, kind As FrameKind)
        MyBase.New(name, source, target, body)
        _length = length
        _kind = kind
    End Sub

    ''' <summary>
    ''' Backed by Byte, so every kind fits in one byte, and each named code equals its numeric
    ''' value.
    ''' </summary>
    Friend Enum FrameKind As Byte
        None = 0
        Code4 = 4
        Code5 = 5
        Code6 = 6
        Code7 = 7
        Code17 = 17
        Code32 = 32
        Code255 = 255
    End Enum
End Class
