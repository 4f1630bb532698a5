using Microsoft.VisualBasic.CompilerServices;

[StandardModule]
internal sealed class ActivationMessageCodes
{
    internal enum State : byte
    {
        Unknown = 0x0,
        Start = 0x1,
        Stop = 0x81,
        GetActivation_Autodetect = 0x04,
        GetActivation_ByID = 0x05,
        GetActivationList = 0x08,
        UpdateActivations = 0x09,
        GetBindingpoints = 0x0A,
        UpdateBindingpoints = 0x0B,
        RequestActivation = 0x10,
        RequestActivation_Offline = 0x90,
        RequestAwardActivation = 0x11,
        RequestAwardActivation_Offline = 0x91,
        CreateAwardActivation = 0x12,
        DeleteActivation = 0x13,
        DeleteActivation_Offline = 0x93,
        KeepAlive = 0x14,
        FullSync = 0x15,
        FullSync_Offline = 0x95,
        TestConnection = 0x16,
        Installation = 0x17,
        InitDongles = 0x18,
        GetCorrespondence = 0x20,
        SetRegistration = 0x24,
        GetAllRegistrations = 0xA4,
        GetPCInfo = 0x26,
        ReceiveMail = 0x40,
    }
}
