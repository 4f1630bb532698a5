''' <summary>
''' The request flags ProtocolMessageHandler serves (outer type 64); replies carry them as their one
''' flag byte. Offline flags are their online flag plus 128. Same values as
''' LicenseAdapter.Installer's ActivationMessageCodes.State.
''' </summary>
Friend Module ProtocolEvents
    Friend Enum State As Byte
        None = 0
        Logon = 1
        Logon_Offline = 129
        GetLicenses = 4
        ReleaseLicenses = 5
        GetStatus = 8
        GetServices = 9
        GetBindingpoints = 10
        UpdateBindingpoints = 11
        RequestActivation = 16
        RequestActivation_Offline = 144
        ConfirmActivation = 17
        ConfirmActivation_Offline = 145
        UpdateActivation = 18
        DeleteActivation = 19
        DeleteActivation_Offline = 147
        KeepAlive = 20
        FullSync = 21
        FullSync_Offline = 149
        TestConnection = 22
        Installation = 23
        InitDongles = 24
        GetCorrespondence = 32
        SetRegistration = 36
        GetAllRegistrations = 164
        GetPCInfo = 38
        ReceiveMail = 64
    End Enum
End Module
