namespace Scanner.Engine.Enums
{
    /// <summary>
    /// The kind of scanner driver the station scans through.
    /// </summary>
    public enum ScanProviderType
    {
        Simulated,
        Twain,
        Recogniton
    }
}
