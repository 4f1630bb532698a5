''' <summary>
''' Plain data holder pairing a hardware kind with a payload, a title and a label.
''' </summary>
Friend NotInheritable Class ReportItem
    Friend Kind As HardwareKind
    Friend Payload As Byte()
    Friend Title As String
    Friend Label As String
End Class
