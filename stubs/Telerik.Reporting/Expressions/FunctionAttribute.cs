// Stand-in for Telerik Reporting's user-function attribute (Telerik.Reporting.Expressions.FunctionAttribute).
using System;

namespace Telerik.Reporting.Expressions
{
    /// <summary>
    /// Marks a public shared function as callable from report expressions as Namespace.Name(...),
    /// for example My.Localize("Site").
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class FunctionAttribute : Attribute
    {
        public string Category { get; set; }
        public string Namespace { get; set; }
        public string Description { get; set; }
    }
}
