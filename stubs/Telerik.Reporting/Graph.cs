// Stand-in for Telerik Reporting's graph item (Telerik.Reporting: Graph, axes, scales, coordinate systems, series); the stand-in keeps the settings and draws no chart.
using System.Collections.Generic;
using Telerik.Reporting.Drawing;

namespace Telerik.Reporting
{
    public enum GraphSeriesArrangeMode { Clustered, Stacked, Stacked100 }

    /// <summary>
    /// Only RightCenter is defined in this stub; Telerik's GraphItemPosition also has other
    /// positions for legends and titles.
    /// </summary>
    public enum GraphItemPosition { RightCenter }

    public class Graph : ReportItem
    {
        public object DataSource { get; set; }
        public ColorPalette ColorPalette { get; set; }
        public List<GraphGroup> CategoryGroups { get; } = new List<GraphGroup>();
        public List<GraphGroup> SeriesGroups { get; } = new List<GraphGroup>();
        public List<GraphCoordinateSystem> CoordinateSystems { get; } = new List<GraphCoordinateSystem>();
        public List<GraphSeriesBase> Series { get; } = new List<GraphSeriesBase>();
        public List<Filter> Filters { get; } = new List<Filter>();
        public GraphLegend Legend { get; } = new GraphLegend();
        public Style PlotAreaStyle { get; } = new Style();
    }

    public class GraphLegend
    {
        public Unit Height { get; set; }
        public Unit Width { get; set; }
        public Unit Left { get; set; }
        public Unit Top { get; set; }
        public bool IsInsidePlotArea { get; set; }
        public GraphItemPosition Position { get; set; }
        public string Title { get; set; }
        public Style Style { get; } = new Style();
        public Style TitleStyle { get; } = new Style();
    }

    public class GraphGroup
    {
        public string Name { get; set; }
        public List<Grouping> Groupings { get; } = new List<Grouping>();
        public List<Sorting> Sortings { get; } = new List<Sorting>();
    }

    public class GraphAxis
    {
        public string Name { get; set; }
        public GraphScale Scale { get; set; }
        public Style Style { get; } = new Style();
        public Style MajorGridLineStyle { get; } = new Style();
        public Style MinorGridLineStyle { get; } = new Style();
    }

    public abstract class GraphScale { }

    public class NumericalScale : GraphScale { }

    public class CategoryScale : GraphScale
    {
        public double SpacingSlotCount { get; set; }
    }

    public abstract class GraphCoordinateSystem
    {
        public string Name { get; set; }
    }

    public class PolarCoordinateSystem : GraphCoordinateSystem
    {
        public GraphAxis AngularAxis { get; set; }
        public GraphAxis RadialAxis { get; set; }
        public double InnerRadiusRatio { get; set; }
    }

    public abstract class GraphSeriesBase
    {
        public GraphGroup CategoryGroup { get; set; }
        public GraphGroup SeriesGroup { get; set; }
        public GraphCoordinateSystem CoordinateSystem { get; set; }
        public string Legend { get; set; }
        public string LegendFormat { get; set; }
        public string DataPointLabel { get; set; }
    }

    public class BarSeries : GraphSeriesBase
    {
        public GraphSeriesArrangeMode ArrangeMode { get; set; }
        public string X { get; set; }
    }
}
