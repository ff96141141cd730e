// Stand-in for Telerik Reporting's report document and its data types (Telerik.Reporting: Report, Group, Filter, Sorting, ReportParameter, report sources).
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Printing;
using Telerik.Reporting.Drawing;

namespace Telerik.Reporting
{
    public interface IReportDocument
    {
        string Name { get; }
    }

    /// <summary>
    /// A report: sections and groups in Items and Groups, rows from DataSource (a DataSet, DataTable, DataView,
    /// any IEnumerable, or one object), kept to the rows that pass every filter.
    /// </summary>
    public class Report : ReportItemBase, IReportDocument, ISupportInitialize
    {
        public object DataSource { get; set; }
        public List<Group> Groups { get; } = new List<Group>();
        public List<Filter> Filters { get; } = new List<Filter>();
        public List<Sorting> Sortings { get; } = new List<Sorting>();
        public List<ReportParameter> ReportParameters { get; } = new List<ReportParameter>();
        public List<StyleRule> StyleSheet { get; } = new List<StyleRule>();
        public PageSettings PageSettings { get; } = new PageSettings();
        public UnitType UnitOfMeasure { get; set; }
        public Unit Width { get; set; }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class PageSettings
    {
        public bool Landscape { get; set; }
        public MarginsU Margins { get; set; } = new MarginsU(Unit.Cm(2.54), Unit.Cm(2.54), Unit.Cm(2.54), Unit.Cm(2.54));
        public PaperKind PaperKind { get; set; } = PaperKind.Letter;
        public Unit ColumnSpacing { get; set; }
    }

    /// <summary>A report group: its header and footer print around each run of rows with the same grouping values.</summary>
    public class Group
    {
        public string Name { get; set; }
        public GroupHeaderSection GroupHeader { get; set; }
        public GroupFooterSection GroupFooter { get; set; }
        public List<Grouping> Groupings { get; } = new List<Grouping>();
        public List<Sorting> Sortings { get; } = new List<Sorting>();
    }

    public class Grouping
    {
        public Grouping(string expression) { Expression = expression; }

        public string Expression { get; set; }
    }

    public enum SortDirection { Asc, Desc }

    public class Sorting
    {
        public Sorting(string expression, SortDirection direction)
        {
            Expression = expression;
            Direction = direction;
        }

        public string Expression { get; set; }
        public SortDirection Direction { get; set; }
    }

    public enum FilterOperator { Equal, NotEqual, Like, GreaterThan }

    /// <summary>Keeps a row when Expression compared with Value holds; LeftValue and RightValue name the same two sides.</summary>
    public class Filter
    {
        public Filter() { }

        public Filter(string expression, FilterOperator @operator, string value)
        {
            Expression = expression;
            Operator = @operator;
            Value = value;
        }

        public string Expression { get; set; }
        public FilterOperator Operator { get; set; }
        public string Value { get; set; }
        public string LeftValue { get => Expression; set => Expression = value; }
        public string RightValue { get => Value; set => Value = value; }
    }

    public enum ReportParameterType { String, Integer, DateTime }

    public class ReportParameter
    {
        public ReportParameter() { }

        public ReportParameter(string name, ReportParameterType type, object value)
        {
            Name = name;
            Type = type;
            Value = value;
        }

        public string Name { get; set; }
        public ReportParameterType Type { get; set; }
        public object Value { get; set; }
    }

    /// <summary>A value handed to a report source; a value starting with "=" is evaluated against the calling row.</summary>
    public class Parameter
    {
        public Parameter(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class ParameterCollection : List<Parameter>
    {
        public void Add(string name, object value) => Add(new Parameter(name, value));
    }

    public abstract class ReportSource
    {
        public ParameterCollection Parameters { get; } = new ParameterCollection();

        internal abstract Report GetReport();
    }

    public class InstanceReportSource : ReportSource
    {
        public IReportDocument ReportDocument { get; set; }

        internal override Report GetReport() => ReportDocument as Report;
    }
}
