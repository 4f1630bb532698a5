''' <summary>
''' Holds a named payload for one hardware category, together with its revision and signature
''' strings. The constructor replaces the empty-string defaults with whatever is passed, including
''' Nothing.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class Bundle

    Friend Title As String
    Friend Category As HardwareKind
    Friend Payload As Byte()
    Friend Revision As String = String.Empty
    Friend Signature As String = String.Empty

    Public Sub New(ByVal _title As String, ByVal _category As HardwareKind, ByVal _payload As Byte(), ByVal _revision As String, ByVal _signature As String)
        Title = _title
        Category = _category
        Payload = _payload
        Revision = _revision
        Signature = _signature
    End Sub

End Class
