internal interface ISession
{
    bool IsConnected();
    object GetData();
    void Close();
}
