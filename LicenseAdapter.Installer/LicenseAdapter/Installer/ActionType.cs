namespace LicenseAdapter.Installer
{
    public enum ActionType : byte
    {
        Start = 0x0,
        Stop = 0x1,
        StartProgram = 0x3,
        StopProgram = 0x4,
        Register = 0x8,
        RequestActivation = 0x10,
        RequestAwardActivation = 0x11,
        CreateAwardActivation = 0x12,
        DeleteLicense = 0x18,
        FullSync = 0x20,
        ConnectionTest = 0x21,
        Install = 0x22,
        InitDongle = 0x23,
        SendLogFile = 0x40,
        unknown = 0x80,
    }
}
