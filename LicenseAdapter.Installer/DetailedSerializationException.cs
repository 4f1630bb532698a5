using System;
using System.Runtime.Serialization;

internal sealed class DetailedSerializationException : SerializationException
{
    private string detail;

    internal DetailedSerializationException(string message, string detail) : base(message)
    {
        this.detail = detail;
    }

    internal DetailedSerializationException(string message, string detail, Exception innerException) : base(message, innerException)
    {
        this.detail = detail;
    }

    internal string GetDetail()
    {
        return detail;
    }
}
