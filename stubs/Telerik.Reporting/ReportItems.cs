// Stand-in for Telerik Reporting's report items (Telerik.Reporting: ReportItemBase, TextBox, CheckBox, PictureBox, Shape, SubReport, Binding and the sections).
using System;
using System.Collections.Generic;
using Telerik.Reporting.Drawing;
using Telerik.Reporting.Drawing.Shapes;

namespace Telerik.Reporting
{
    public enum PageBreak { None, After }

    public abstract class ReportItemBase
    {
        public string Name { get; set; }
        public Style Style { get; } = new Style();
        public string StyleName { get; set; }
        /// <summary>Shares its state with Style.Visible.</summary>
        public bool Visible { get => Style.Visible; set => Style.Visible = value; }
        public bool KeepTogether { get; set; } = true;
        public List<ReportItemBase> Items { get; } = new List<ReportItemBase>();
        public List<FormattingRule> ConditionalFormatting { get; } = new List<FormattingRule>();
        public List<Binding> Bindings { get; } = new List<Binding>();

        /// <summary>Raised once per processed instance, before its data is read; the sender is the processing element.</summary>
        public event EventHandler ItemDataBinding;

        internal void OnItemDataBinding(object processingItem) => ItemDataBinding?.Invoke(processingItem, EventArgs.Empty);
    }

    /// <summary>An item placed inside a section or a table cell.</summary>
    public abstract class ReportItem : ReportItemBase
    {
        public PointU Location { get; set; }
        public SizeU Size { get; set; }
        public Unit Width { get => Size.Width; set => Size = new SizeU(value, Size.Height); }
        public Unit Height { get => Size.Height; set => Size = new SizeU(Size.Width, value); }
    }

    /// <summary>Binds an item property (only "Visible" and "Value" are applied) to an expression.</summary>
    public class Binding
    {
        public Binding(string propertyPath, string expression)
        {
            PropertyPath = propertyPath;
            Expression = expression;
        }

        public string PropertyPath { get; set; }
        public string Expression { get; set; }
    }

    public abstract class TextItemBase : ReportItem
    {
        public string Value { get; set; } = string.Empty;
        public string Format { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public bool Multiline { get; set; } = true;
    }

    public class TextBox : TextItemBase
    {
        /// <summary>The interactive action of the item; the stand-in renders none.</summary>
        public object Action { get; set; }
    }

    public class HtmlTextBox : TextItemBase
    {
    }

    public class CheckBox : ReportItem
    {
        public object Value { get; set; }
        public string Text { get; set; }
        public bool CanShrink { get; set; }
    }

    public class PictureBox : ReportItem
    {
        public object Value { get; set; }
        public string MimeType { get; set; }
        public ImageSizeMode Sizing { get; set; }
    }

    public class Shape : ReportItem
    {
        public LineShape ShapeType { get; set; }
    }

    public class SubReport : ReportItem
    {
        public ReportSource ReportSource { get; set; }
    }

    public abstract class ReportSectionBase : ReportItemBase
    {
        public Unit Height { get; set; }
        public PageBreak PageBreak { get; set; }
    }

    public class DetailSection : ReportSectionBase { }
    public class PageHeaderSection : ReportSectionBase { }
    public class PageFooterSection : ReportSectionBase { }
    public class ReportHeaderSection : ReportSectionBase { }
    public class ReportFooterSection : ReportSectionBase { }
    public class GroupFooterSection : ReportSectionBase { }

    public class GroupHeaderSection : ReportSectionBase
    {
        public bool PrintOnEveryPage { get; set; }
    }
}
