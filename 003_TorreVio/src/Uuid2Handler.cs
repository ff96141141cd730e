namespace TorreVio {
    /// <summary>
    /// Called when an operation completes with two UUID string results.
    /// </summary>
    /// <param name="uuid1">First UUID string.</param>
    /// <param name="uuid2">Second UUID string.</param>
    public delegate void Uuid2Handler(string uuid1, string uuid2);
}
