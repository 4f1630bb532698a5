using System.Net;

namespace LicenseAdapter.Installer
{
    public interface IConfigData
    {
        IPAddress IP { get; set; }
        int Port { get; set; }
        int TCPTimeout { get; set; }
        int CallTimeout { get; set; }
    }
}
