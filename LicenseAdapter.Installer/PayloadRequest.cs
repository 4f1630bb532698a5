internal sealed class PayloadRequest : TuTNet.Request
{
    internal PayloadRequest(string ID, byte[] request) : base((byte)2, request, 1, ID, null) { }
    internal PayloadRequest(string ID, Frame.FrameCode action)
        : base((byte)2, new byte[] { (byte)action }, 1, ID, null) { }

}
