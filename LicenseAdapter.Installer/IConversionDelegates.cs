internal interface IConversionDelegates
{
    public delegate T StringParser<T>(string value);
    public delegate string ValueFormatter<T>(T value);
}
