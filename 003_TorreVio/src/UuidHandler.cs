namespace TorreVio {
    /// <summary>
    /// Called when an operation completes with a UUID string result.
    /// </summary>
    /// <param name="uuid">Value of the UUID string result.</param>
    public delegate void UuidHandler(string uuid);
}
