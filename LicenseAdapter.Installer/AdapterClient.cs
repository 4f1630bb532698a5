using System.Net;

using TuTNet.MessageHandlerSpecific;

internal sealed class AdapterClient : ServiceClientBase<CallbackSlot<ClientContext>, ClientContext>
{
    internal AdapterClient(string name, IPAddress ip, int port, int callTimeout, int tcpTimeout, ServerSettings settings, ConnectionPolicy policy)
        : base(name, ip, port, callTimeout, tcpTimeout, settings, policy)
    {
        _handler = new CallbackSlot<ClientContext>(OnReceive, new MsgHandler_HandleException(HandleException));
        _data = new ClientContext();
        PrototypesInit();
    }
}
