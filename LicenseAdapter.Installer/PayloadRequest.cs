internal sealed class PayloadRequest : TuTNet.Request
{
    internal PayloadRequest(string ID, byte[] request) : base(2, request, 1, ID, null) { }
    internal PayloadRequest(string ID, Frame.FrameCode action)
        : base(2, new byte[] { (byte)action }, 1, ID, null) { }

}
