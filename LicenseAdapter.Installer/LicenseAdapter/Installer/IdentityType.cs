namespace LicenseAdapter.Installer
{
    public enum IdentityType : byte
    {
        Unknown = 0x0,
        Desktop = 0x01,
        Server = 0x2,
        TerminalServer = 0x4
    }
}
