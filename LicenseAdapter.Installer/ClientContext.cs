/// <summary>
/// hold all objects which could accessed by the action
/// </summary>
internal sealed class ClientContext
{
    internal ConfigurationData Config;
    internal PlaceholderCodec Diagnostics;
    internal ConnectionPool Connections;
    internal CommandQueue Commands;
    internal SessionStore Sessions;
    internal TaskScheduler Scheduler;
    internal AccountInfo Accounts;
    internal UpdateTracker Updates;

    internal ClientContext()
    {
        Config = new ConfigurationData();
        Diagnostics = new PlaceholderCodec();
        Connections = new ConnectionPool();
        Commands = new CommandQueue();
        Sessions = new SessionStore();
        Scheduler = new TaskScheduler();
        Accounts = new AccountInfo();
        Updates = new UpdateTracker();
    }
}
