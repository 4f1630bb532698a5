''' <summary>
''' Holds one license record's values. They are set once in the constructor and read only through
''' getters, and no member reassigns them afterwards.
''' </summary>
Friend Class LicenseRecord
    Private _payload As Byte()
    Private _machineKind As MachineKind
    Private _hardwareKind As HardwareKind
    Private _length As Integer
    Private _identifier As Guid
    Private _label As String
    Private _majorVersion As Integer
    Private _minorVersion As Integer
    Private _revision As Integer
    Private _startTime As DateTime
    Private _endTime As DateTime

    ''' <summary>
    ''' Arguments are stored exactly as given, with no validation. A Nothing payload or label, a
    ''' negative length, or an end time before the start time is kept as is.
    ''' </summary>
    Friend Sub New(payload As Byte(), machineKind As MachineKind, hardwareKind As HardwareKind, length As Integer, identifier As Guid, label As String, majorVersion As Integer, minorVersion As Integer, revision As Integer, startTime As DateTime, endTime As DateTime)
        _payload = payload
        _machineKind = machineKind
        _hardwareKind = hardwareKind
        _length = length
        _identifier = identifier
        _label = label
        _majorVersion = majorVersion
        _minorVersion = minorVersion
        _revision = revision
        _startTime = startTime
        _endTime = endTime
    End Sub

    ''' <summary>
    ''' Returns the same array the constructor received, not a copy, so a caller that edits its
    ''' bytes changes this record's payload too.
    ''' </summary>
    Friend Function GetPayload() As Byte()
        Return _payload
    End Function

    Friend Function GetMachineKind() As MachineKind
        Return _machineKind
    End Function

    Friend Function GetHardwareKind() As HardwareKind
        Return _hardwareKind
    End Function

    Friend Function GetLength() As Integer
        Return _length
    End Function

    Friend Function GetIdentifier() As Guid
        Return _identifier
    End Function

    Friend Function GetLabel() As String
        Return _label
    End Function

    Friend Function GetMajorVersion() As Integer
        Return _majorVersion
    End Function

    Friend Function GetMinorVersion() As Integer
        Return _minorVersion
    End Function

    Friend Function GetRevision() As Integer
        Return _revision
    End Function

    ''' <summary>
    ''' Start and end times keep whatever DateTime Kind the caller supplied. No conversion to local
    ''' or UTC time happens here.
    ''' </summary>
    Friend Function GetStartTime() As DateTime
        Return _startTime
    End Function

    Friend Function GetEndTime() As DateTime
        Return _endTime
    End Function
End Class
