internal interface ISessionProvider
{
    ISession GetSession();
}
