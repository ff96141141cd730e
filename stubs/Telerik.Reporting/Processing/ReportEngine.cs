// Stand-in for Telerik Reporting's processing and layout: binds a report to its data, runs groups, details, tables and subreports, and lays the text out on pages.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing.Printing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Telerik.Reporting.Expressions;

namespace Telerik.Reporting.Processing
{
    /// <summary>One line of text at a place, in points from the top left of its block.</summary>
    internal sealed class Fragment
    {
        internal double X, Y, Size;
        internal string Text;
    }

    /// <summary>Laid-out content of a section, item or table.</summary>
    internal class Block
    {
        internal double Height;
        internal readonly List<Fragment> Fragments = new List<Fragment>();
        internal bool BreakAfter;

        internal void Add(Block block, double dx, double dy)
        {
            foreach (var f in block.Fragments)
                Fragments.Add(new Fragment { X = f.X + dx, Y = f.Y + dy, Size = f.Size, Text = f.Text });
        }
    }

    internal sealed class RenderedPage
    {
        internal double Width, Height;
        internal readonly List<Fragment> Fragments = new List<Fragment>();
    }

    internal static class ReportEngine
    {
        /// <summary>Processes the report of the source with the source's parameters and cuts it into pages.</summary>
        internal static List<RenderedPage> Render(ReportSource source)
        {
            var report = source?.GetReport() ?? throw new ReportProcessingException("The report source holds no report.");
            var run = new ReportRun(report, source.Parameters, new EvalContext());
            var bands = run.Body();

            var settings = report.PageSettings;
            double width, height;
            switch (settings.PaperKind)
            {
                case PaperKind.A4: width = 595.28; height = 841.89; break;
                case PaperKind.Legal: width = 612; height = 1008; break;
                // Only A4 and Legal get their own size here. Every other PaperKind, Letter
                // included, is laid out on 612 by 792 points, whereas Telerik uses the real size
                // of each paper kind.
                default: width = 612; height = 792; break;
            }
            if (settings.Landscape) { var w = width; width = height; height = w; }
            var margins = settings.Margins;
            double left = margins.Left.Points, top = margins.Top.Points;
            var pageHeader = report.Items.OfType<PageHeaderSection>().FirstOrDefault();
            var pageFooter = report.Items.OfType<PageFooterSection>().FirstOrDefault();
            double headerHeight = pageHeader != null && pageHeader.Visible ? pageHeader.Height.Points : 0;
            double footerHeight = pageFooter != null && pageFooter.Visible ? pageFooter.Height.Points : 0;
            double bodyTop = top + headerHeight;
            double bodyHeight = Math.Max(36, height - top - margins.Bottom.Points - headerHeight - footerHeight);

            // Body bands go on pages one after the other; a band taller than what is left starts a new page,
            // and a band taller than a page is cut between its lines.
            var bodies = new List<List<Fragment>> { new List<Fragment>() };
            double y = 0;
            foreach (var band in bands)
            {
                if (y > 0 && y + band.Height > bodyHeight) { bodies.Add(new List<Fragment>()); y = 0; }
                double offset = 0;
                var rest = band.Fragments.OrderBy(f => f.Y).ToList();
                while (rest.Count > 0)
                {
                    var fits = rest.Where(f => f.Y - offset + f.Size * 1.2 <= bodyHeight - y).ToList();
                    if (fits.Count == 0 && y == 0) fits.Add(rest[0]);
                    foreach (var f in fits)
                        bodies[bodies.Count - 1].Add(new Fragment { X = f.X, Y = f.Y - offset + y, Size = f.Size, Text = f.Text });
                    rest = rest.Except(fits).ToList();
                    if (rest.Count == 0) break;
                    bodies.Add(new List<Fragment>());
                    offset = rest[0].Y;
                    y = 0;
                }
                y += band.Height - offset;
                if (band.BreakAfter) { bodies.Add(new List<Fragment>()); y = 0; }
            }
            if (bodies.Count > 1 && bodies[bodies.Count - 1].Count == 0 && y == 0) bodies.RemoveAt(bodies.Count - 1);

            var pages = new List<RenderedPage>();
            for (int n = 0; n < bodies.Count; n++)
            {
                var page = new RenderedPage { Width = width, Height = height };
                run.Context.PageNumber = n + 1;
                run.Context.PageCount = bodies.Count;
                var firstRow = run.Rows.FirstOrDefault();
                run.Scope = run.Rows;
                if (headerHeight > 0) Place(page, run.RenderSection(pageHeader, firstRow), left, top);
                foreach (var f in bodies[n])
                    page.Fragments.Add(new Fragment { X = f.X + left, Y = f.Y + bodyTop, Size = f.Size, Text = f.Text });
                if (footerHeight > 0) Place(page, run.RenderSection(pageFooter, firstRow), left, height - margins.Bottom.Points - footerHeight);
                pages.Add(page);
            }
            return pages;
        }

        private static void Place(RenderedPage page, Block block, double x, double y)
        {
            if (block == null) return;
            foreach (var f in block.Fragments)
                page.Fragments.Add(new Fragment { X = f.X + x, Y = f.Y + y, Size = f.Size, Text = f.Text });
        }

        /// <summary>The rows of a data source: a DataSet's first table, a DataTable or DataView as DataRowViews, the items of any other IEnumerable, or one object.</summary>
        internal static List<object> RowsOf(object dataSource)
        {
            switch (dataSource)
            {
                case null: return new List<object>();
                case DataSet set: return set.Tables.Count > 0 ? set.Tables[0].DefaultView.Cast<object>().ToList() : new List<object>();
                case DataTable table: return table.DefaultView.Cast<object>().ToList();
                case string _: return new List<object> { dataSource };
                case IEnumerable items: return items.Cast<object>().ToList();
                default: return new List<object> { dataSource };
            }
        }
    }

    /// <summary>One processing pass of one report (the main report or a subreport).</summary>
    internal sealed class ReportRun
    {
        private readonly Report _report;
        internal readonly EvalContext Context;
        internal readonly List<object> Rows;
        /// <summary>The rows that Sum and Count in the section being printed run over.</summary>
        internal List<object> Scope;

        internal ReportRun(Report report, IEnumerable<Parameter> passed, EvalContext caller)
        {
            _report = report;
            var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (var p in report.ReportParameters) values[p.Name] = p.Value;
            foreach (var p in passed) values[p.Name] = ExpressionEvaluator.Evaluate(p.Value, caller);
            foreach (var p in report.ReportParameters) values[p.Name] = ConvertParameter(values[p.Name], p.Type);
            Context = new EvalContext { Parameters = values, PageNumber = caller.PageNumber, PageCount = caller.PageCount };

            // A report without a data source still prints its detail once.
            var rows = report.DataSource == null ? new List<object> { null } : ReportEngine.RowsOf(report.DataSource);
            rows = rows.Where(r => report.Filters.All(f => ExpressionEvaluator.FilterHolds(f, At(r)))).ToList();
            foreach (var sorting in Enumerable.Reverse(report.Sortings))
            {
                var keyed = rows.Select(r => new { Row = r, Key = ExpressionEvaluator.Evaluate(sorting.Expression, At(r)) }).ToList();
                var comparer = Comparer<object>.Create(ExpressionEvaluator.Compare);
                rows = (sorting.Direction == SortDirection.Desc ? keyed.OrderByDescending(k => k.Key, comparer) : keyed.OrderBy(k => k.Key, comparer)).Select(k => k.Row).ToList();
            }
            Rows = rows;
            Scope = rows;
        }

        private static object ConvertParameter(object value, ReportParameterType type)
        {
            value = ExpressionEvaluator.Clean(value);
            if (value == null) return null;
            switch (type)
            {
                case ReportParameterType.Integer: return Convert.ToInt32(value, CultureInfo.CurrentCulture);
                case ReportParameterType.DateTime: return Convert.ToDateTime(value, CultureInfo.CurrentCulture);
                // Only Integer and DateTime are converted here, and every other type is kept as
                // text. Telerik gives Boolean and Float parameters values of their own types.
                default: return ExpressionEvaluator.ToText(value);
            }
        }

        private EvalContext At(object row, object itemRow = null) => new EvalContext
        {
            Row = row,
            ItemRow = itemRow,
            ScopeRows = Scope,
            Parameters = Context.Parameters,
            PageNumber = Context.PageNumber,
            PageCount = Context.PageCount
        };

        #region Sections and groups

        /// <summary>Report header, the groups with their details, and report footer, as bands.</summary>
        internal List<Block> Body()
        {
            var bands = new List<Block>();
            var first = Rows.FirstOrDefault();
            Scope = Rows;
            AddBand(bands, _report.Items.OfType<ReportHeaderSection>().FirstOrDefault(), first);
            RunGroups(bands, 0, Rows);
            Scope = Rows;
            AddBand(bands, _report.Items.OfType<ReportFooterSection>().FirstOrDefault(), first);
            return bands;
        }

        private void RunGroups(List<Block> bands, int level, List<object> rows)
        {
            Scope = rows;
            if (level == _report.Groups.Count)
            {
                foreach (var row in rows)
                    foreach (var detail in _report.Items.OfType<Telerik.Reporting.DetailSection>())
                        AddBand(bands, detail, row);
                return;
            }
            var group = _report.Groups[level];
            var expressions = group.Groupings.Where(g => !string.IsNullOrEmpty(g.Expression)).ToList();
            var runs = rows.GroupBy(r => string.Join("\u0001", expressions.Select(g => ExpressionEvaluator.ToText(ExpressionEvaluator.Evaluate(g.Expression, At(r))))));
            foreach (var run in runs)
            {
                var groupRows = run.ToList();
                Scope = groupRows;
                AddBand(bands, group.GroupHeader, groupRows[0]);
                RunGroups(bands, level + 1, groupRows);
                Scope = groupRows;
                AddBand(bands, group.GroupFooter, groupRows[0]);
            }
        }

        private void AddBand(List<Block> bands, ReportSectionBase section, object row)
        {
            var band = section == null ? null : RenderSection(section, row);
            if (band != null) bands.Add(band);
        }

        internal Block RenderSection(ReportSectionBase section, object row)
        {
            section.OnItemDataBinding(section is Telerik.Reporting.DetailSection detail ? new DetailSection(detail, row) : new ProcessingElement(section, row));
            if (!IsVisible(section, row)) return null;
            var block = LayOut(section.Items.OfType<ReportItem>(), row, section.Height.Points);
            // Only PageBreak.After starts a new page here. Before and BeforeAndAfter, which
            // Telerik honors, give no break.
            block.BreakAfter = section.PageBreak == PageBreak.After;
            return block;
        }

        #endregion

        #region Items

        /// <summary>Places items at their locations; an item that grows pushes down the items below it.</summary>
        private Block LayOut(IEnumerable<ReportItem> items, object row, double minHeight)
        {
            var block = new Block { Height = minHeight };
            var grown = new List<KeyValuePair<double, double>>();
            foreach (var item in items.OrderBy(i => i.Location.Y.Points).ThenBy(i => i.Location.X.Points))
            {
                double y = item.Location.Y.Points, designHeight = item.Size.Height.Points;
                double shift = grown.Where(g => g.Key <= y + 0.01).Sum(g => g.Value);
                var content = RenderItem(item, row, item.Size.Width.Points);
                double height = content == null ? designHeight : Math.Max(designHeight, content.Height);
                if (content != null) block.Add(content, item.Location.X.Points, y + shift);
                if (height > designHeight) grown.Add(new KeyValuePair<double, double>(y + designHeight, height - designHeight));
                block.Height = Math.Max(block.Height, y + shift + height);
            }
            return block;
        }

        private Block RenderItem(ReportItem item, object row, double width)
        {
            var instance = item is Telerik.Reporting.Table table ? new Table(table, row) : new ProcessingElement(item, row);
            item.OnItemDataBinding(instance);
            if (!IsVisible(item, row)) return null;
            switch (item)
            {
                case TextItemBase text:
                    var value = Bound(item, "Value", row, text.Value);
                    var shown = value is string s && s.StartsWith("#ERROR") ? s : Display(value, text.Format);
                    // Tags are dropped and the rest is shown as plain text, with entities such as
                    // &amp; left as written. Telerik's HtmlTextBox renders the markup's formatting
                    // and decodes entities.
                    if (item is HtmlTextBox) shown = Regex.Replace(shown, "<[^>]*>", string.Empty);
                    return TextBlock(shown, width, item.Size.Height.Points, FontSize(item));
                case CheckBox check:
                    // The value prints as the text [x] or [ ] in front of the caption, where
                    // Telerik draws a check box glyph.
                    var mark = ExpressionEvaluator.ToBool(Bound(item, "Value", row, check.Value)) ? "[x] " : "[ ] ";
                    return TextBlock(mark + Display(Eval(check.Text, row), null), width, item.Size.Height.Points, FontSize(item));
                case SubReport sub:
                    return RenderSubReport(sub, row);
                case Telerik.Reporting.Table grid:
                    return RenderTable(grid, row, ((Table)instance).DataSource);
                default:
                    // Pictures, shapes and graphs keep their room; the stand-in renders text only.
                    return new Block { Height = item.Size.Height.Points };
            }
        }

        private object Eval(object value, object row)
        {
            try { return ExpressionEvaluator.Evaluate(value, At(row)); }
            catch (Exception e) { return "#ERROR# " + e.Message; }
        }

        private object Bound(Telerik.Reporting.ReportItemBase item, string property, object row, object value)
        {
            var binding = item.Bindings.LastOrDefault(b => string.Equals(b.PropertyPath, property, StringComparison.OrdinalIgnoreCase));
            return Eval(binding != null ? binding.Expression : value, row);
        }

        private static string Display(object value, string format)
        {
            value = ExpressionEvaluator.Clean(value);
            if (value == null) return string.Empty;
            if (!string.IsNullOrEmpty(format)) return string.Format(CultureInfo.CurrentCulture, format, value);
            return ExpressionEvaluator.ToText(value);
        }

        /// <summary>Style.Visible, then every formatting rule whose filters hold, then a "Visible" binding.</summary>
        private bool IsVisible(Telerik.Reporting.ReportItemBase item, object row)
        {
            bool visible = item.Style.Visible;
            foreach (var rule in item.ConditionalFormatting)
            {
                if (rule.Style.VisibleSet.HasValue && rule.Filters.All(f => ExpressionEvaluator.FilterHolds(f, At(row))))
                    visible = rule.Style.VisibleSet.Value;
            }
            if (item.Bindings.Any(b => string.Equals(b.PropertyPath, "Visible", StringComparison.OrdinalIgnoreCase)))
                visible = ExpressionEvaluator.ToBool(Bound(item, "Visible", row, null));
            return visible;
        }

        /// <summary>The item's own font size, else the last style rule that selects it, else 10 points.</summary>
        private double FontSize(Telerik.Reporting.ReportItemBase item)
        {
            if (item.Style.Font.SizeSet.HasValue) return item.Style.Font.SizeSet.Value.Points;
            var rule = _report.StyleSheet.LastOrDefault(r => r.Style.Font.SizeSet.HasValue && r.Selectors.Any(s => s.Matches(item)));
            return rule != null ? rule.Style.Font.Size.Points : 10;
        }

        /// <summary>Text in lines: its own line breaks, then words wrapped to the width (Helvetica averages half an em a character).</summary>
        private static Block TextBlock(string text, double width, double minHeight, double size)
        {
            var block = new Block();
            int perLine = Math.Max(1, (int)(width / (size * 0.5)));
            var lines = new List<string>();
            foreach (var raw in text.Replace("\r\n", "\n").Split('\n'))
            {
                var line = string.Empty;
                foreach (var word in raw.Split(' '))
                {
                    if (line.Length > 0 && line.Length + 1 + word.Length > perLine) { lines.Add(line); line = word; }
                    else line = line.Length > 0 ? line + " " + word : word;
                }
                lines.Add(line);
            }
            for (int i = 0; i < lines.Count; i++)
                if (lines[i].Trim().Length > 0) block.Fragments.Add(new Fragment { X = 0, Y = i * size * 1.2, Size = size, Text = lines[i] });
            block.Height = Math.Max(minHeight, text.Length == 0 ? 0 : lines.Count * size * 1.2);
            return block;
        }

        #endregion

        #region Subreports and tables

        /// <summary>The subreport's body, with its parameters evaluated against the calling row.</summary>
        private Block RenderSubReport(SubReport sub, object row)
        {
            var report = sub.ReportSource?.GetReport();
            if (report == null) return new Block { Height = sub.Size.Height.Points };
            var inner = new ReportRun(report, sub.ReportSource.Parameters, At(row));
            var block = new Block();
            foreach (var band in inner.Body())
            {
                block.Add(band, 0, block.Height);
                block.Height += band.Height;
            }
            return block;
        }

        /// <summary>
        /// The header row from the column groups' items, then the body rows: leaf row groups take the body rows
        /// in order, and a group with groupings repeats its rows once per data row.
        /// </summary>
        private Block RenderTable(Telerik.Reporting.Table table, object row, object dataSource)
        {
            var rows = ReportEngine.RowsOf(dataSource)
                .Where(r => table.Filters.All(f => ExpressionEvaluator.FilterHolds(f, At(r, row)))).ToList();
            var columnX = new List<double> { 0 };
            foreach (var column in table.Body.Columns) columnX.Add(columnX[columnX.Count - 1] + column.Width.Points);
            var block = new Block();
            var first = rows.FirstOrDefault();
            var outerScope = Scope;
            Scope = rows;

            if (table.ColumnGroups.Any(g => g.ReportItem != null))
            {
                double headerHeight = 0;
                for (int c = 0; c < table.ColumnGroups.Count && c + 1 < columnX.Count; c++)
                {
                    var header = table.ColumnGroups[c].ReportItem;
                    if (header == null) continue;
                    var content = RenderItem(header, first, columnX[c + 1] - columnX[c]);
                    if (content != null) block.Add(content, columnX[c], 0);
                    headerHeight = Math.Max(headerHeight, Math.Max(header.Size.Height.Points, content?.Height ?? 0));
                }
                block.Height = headerHeight;
            }

            var leafRows = new Dictionary<TableGroup, int>();
            void Number(IEnumerable<TableGroup> groups)
            {
                foreach (var g in groups)
                    if (g.ChildGroups.Count == 0) leafRows[g] = leafRows.Count; else Number(g.ChildGroups);
            }
            Number(table.RowGroups);

            // The ReportItem of a row group is never rendered here, so row header cells do not
            // appear. Telerik shows them beside the body rows.
            void Run(IEnumerable<TableGroup> groups, List<object> scope, object current)
            {
                foreach (var g in groups)
                {
                    // A group with any grouping, even one on a field expression, repeats once per
                    // data row here. Telerik makes one instance per distinct grouping value and
                    // keeps per-row repetition for a detail group.
                    foreach (var r in g.Groupings.Count > 0 ? scope : new List<object> { current })
                    {
                        var groupScope = g.Groupings.Count > 0 ? new List<object> { r } : scope;
                        if (g.ChildGroups.Count > 0) Run(g.ChildGroups, groupScope, r);
                        else BodyRow(leafRows[g], r);
                    }
                }
            }

            void BodyRow(int index, object current)
            {
                if (index >= table.Body.Rows.Count) return;
                double height = table.Body.Rows[index].Height.Points;
                foreach (var cell in table.Body.Cells.Where(c => c.Row == index && c.Column < table.Body.Columns.Count))
                {
                    int end = Math.Min(cell.Column + cell.ColumnSpan, table.Body.Columns.Count);
                    var content = RenderItem(cell.Item, current, columnX[end] - columnX[cell.Column]);
                    if (content == null) continue;
                    block.Add(content, columnX[cell.Column], block.Height);
                    height = Math.Max(height, content.Height);
                }
                block.Height += height;
            }

            Run(table.RowGroups, rows, first);
            Scope = outerScope;
            return block;
        }

        #endregion
    }
}
