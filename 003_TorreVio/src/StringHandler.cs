namespace TorreVio {
    /// <summary>
    /// Called when an operation completes with a string result.
    /// </summary>
    /// <param name="string">Value of the result string.</param>
    public delegate void StringHandler(string @string);
}
