namespace TorreVio {

    /// <summary>
    /// Internal error callback; carries the native Galrarel.AvgError_t code rather than the public
    /// AvgError used by RequestResultFrameHandler.
    /// </summary>
    internal delegate void QueryErrorDelegate(Galrarel.AvgError_t error);

    /// <summary>
    /// Called when a query matching some data is completed.
    /// </summary>
    /// <param name="result">The instance of the object which initiated the query.</param>
    /// <param name="queryState">The current state of the query.</param>
    public delegate void QueryResultHandler(IQueryResult result, QueryState queryState);
}
