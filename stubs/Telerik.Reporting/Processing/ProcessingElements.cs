// Stand-in for Telerik Reporting's processing elements (Telerik.Reporting.Processing: the per-instance objects handed to ItemDataBinding handlers).
namespace Telerik.Reporting.Processing
{
    /// <summary>The data row an element is bound to; RawData is the row as the data source holds it (a DataRowView for a DataTable).</summary>
    public class DataItem
    {
        internal DataItem(object rawData) { RawData = rawData; }

        public object RawData { get; }

        public object this[string fieldName] => Expressions.ExpressionEvaluator.GetField(RawData, fieldName);
    }

    /// <summary>One processed instance of a report item.</summary>
    public class ProcessingElement
    {
        internal ProcessingElement(Telerik.Reporting.ReportItemBase definition, object row)
        {
            DataObject = new DataItem(row);
        }

        public DataItem DataObject { get; }
    }

    public class DetailSection : ProcessingElement
    {
        internal DetailSection(Telerik.Reporting.DetailSection definition, object row) : base(definition, row) { }
    }

    /// <summary>A table instance; its DataObject is the row of the section or cell the table sits in.</summary>
    public class Table : ProcessingElement
    {
        internal Table(Telerik.Reporting.Table definition, object row) : base(definition, row) { DataSource = definition.DataSource; }

        /// <summary>
        /// The rows this instance shows: the definition's DataSource as it is when the instance is made (before its
        /// ItemDataBinding), or what an ItemDataBinding handler sets here; a later change to the definition reaches
        /// only the instances made after it.
        /// </summary>
        public object DataSource { get; set; }
    }
}
