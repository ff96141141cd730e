namespace TorreVio {
    /// <summary>
    /// Called an operation completes with no return value.
    /// </summary>
    public delegate void VoidHandler();
}
