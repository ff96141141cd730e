// Stand-in for Telerik Reporting's styling types (Telerik.Reporting.Drawing: Style, style rules, selectors, formatting rules, palettes, line shapes).
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Telerik.Reporting.Drawing
{
    public enum HorizontalAlign { Left, Center, Right, Justify }

    public enum VerticalAlign { Top, Middle, Bottom }

    public enum BorderType { None, Solid, Dashed, Dotted, Double, Groove }

    public enum BackgroundRepeat { Repeat, NoRepeat }

    public enum ImageSizeMode { Stretch, ScaleProportional }

    /// <summary>One value per side; Default stands for every side not set on its own.</summary>
    public class Sides<T>
    {
        private T _default;
        private readonly Dictionary<string, T> _sides = new Dictionary<string, T>();

        public T Default { get => _default; set => _default = value; }
        public T Left { get => Get(nameof(Left)); set => _sides[nameof(Left)] = value; }
        public T Right { get => Get(nameof(Right)); set => _sides[nameof(Right)] = value; }
        public T Top { get => Get(nameof(Top)); set => _sides[nameof(Top)] = value; }
        public T Bottom { get => Get(nameof(Bottom)); set => _sides[nameof(Bottom)] = value; }

        private T Get(string side) => _sides.TryGetValue(side, out var v) ? v : _default;
    }

    public class FontInfo
    {
        internal Unit? SizeSet;

        public string Name { get; set; } = "Arial";
        public Unit Size { get => SizeSet ?? Unit.Point(10); set => SizeSet = value; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public bool Underline { get; set; }
        public bool Strikeout { get; set; }
    }

    public class BackgroundImage
    {
        public BackgroundRepeat Repeat { get; set; }
    }

    public class Style
    {
        internal bool? VisibleSet;

        public Color BackgroundColor { get; set; }
        public Color Color { get; set; }
        public Color LineColor { get; set; }
        public Unit LineWidth { get; set; }
        public FontInfo Font { get; } = new FontInfo();
        public HorizontalAlign TextAlign { get; set; }
        public VerticalAlign VerticalAlign { get; set; }
        public bool Visible { get => VisibleSet ?? true; set => VisibleSet = value; }
        public Sides<Color> BorderColor { get; } = new Sides<Color>();
        public Sides<BorderType> BorderStyle { get; } = new Sides<BorderType>();
        public Sides<Unit> BorderWidth { get; } = new Sides<Unit>();
        public Sides<Unit> Padding { get; } = new Sides<Unit>();
        public BackgroundImage BackgroundImage { get; } = new BackgroundImage();
    }

    public interface ISelector
    {
        /// <summary>True when the rule's style applies to the item.</summary>
        bool Matches(ReportItemBase item);
    }

    /// <summary>Selects the items whose StyleName is the given name.</summary>
    public class StyleSelector : ISelector
    {
        public StyleSelector(string styleName) { StyleName = styleName; }

        public string StyleName { get; }

        public bool Matches(ReportItemBase item) => string.Equals(item.StyleName, StyleName, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>Selects the items of the given type or a type derived from it.</summary>
    public class TypeSelector : ISelector
    {
        public TypeSelector(Type type) { Type = type; }

        public Type Type { get; }

        public bool Matches(ReportItemBase item) => Type.IsInstanceOfType(item);
    }

    public class StyleRule
    {
        public List<ISelector> Selectors { get; } = new List<ISelector>();
        public Style Style { get; } = new Style();
    }

    /// <summary>A style applied to an item when every filter holds for the current data row.</summary>
    public class FormattingRule
    {
        public List<Filter> Filters { get; } = new List<Filter>();
        public Style Style { get; } = new Style();
    }

    public class ColorPalette
    {
        public List<Color> Colors { get; } = new List<Color>();
    }
}

namespace Telerik.Reporting.Drawing.Shapes
{
    /// <summary>
    /// Only the horizontal direction exists here, under three names. Telerik Reporting's
    /// LineDirection also has vertical and diagonal directions.
    /// </summary>
    public enum LineDirection { EW, EastWest = EW, Horizontal = EW }

    public class LineShape
    {
        public LineShape(LineDirection direction) { Direction = direction; }

        public LineDirection Direction { get; }
    }
}
