namespace LicenseAdapter.Installer
{
    public enum LicenseBinding : byte
    {
        Unknown = 0x00,
        Hardware = 0x01,
        Dongle = 0x02,
        Online = 0x4,
        MobilePhone = 0x8
    }
}
