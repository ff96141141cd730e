// Stand-in for Telerik Reporting's measurement types (Telerik.Reporting.Drawing: Unit, UnitType, SizeU, PointU, MarginsU).
namespace Telerik.Reporting.Drawing
{
    /// <summary>
    /// Only these units exist here. Telerik Reporting also has Inch, with a matching Unit.Inch
    /// factory, and this stub has neither.
    /// </summary>
    public enum UnitType
    {
        Pixel,
        Point,
        Cm,
        Mm,
        Metric
    }

    /// <summary>A length with its unit; the renderer works in points.</summary>
    public struct Unit
    {
        public Unit(double value, UnitType type)
        {
            Value = value;
            Type = type;
            IsEmpty = false;
        }

        public double Value { get; }
        public UnitType Type { get; }
        internal bool IsEmpty { get; private set; }

        public static readonly Unit Empty = new Unit { IsEmpty = true };

        public static Unit Cm(double value) => new Unit(value, UnitType.Cm);
        public static Unit Mm(double value) => new Unit(value, UnitType.Mm);
        public static Unit Point(double value) => new Unit(value, UnitType.Point);
        public static Unit Pixel(double value) => new Unit(value, UnitType.Pixel);

        /// <summary>The length in points (1/72 inch); pixels count at 96 per inch.</summary>
        internal double Points
        {
            get
            {
                if (IsEmpty) return 0;
                switch (Type)
                {
                    case UnitType.Pixel: return Value * 0.75;
                    case UnitType.Point: return Value;
                    case UnitType.Mm: return Value * 72.0 / 25.4;
                    default: return Value * 72.0 / 2.54;
                }
            }
        }
    }

    public struct SizeU
    {
        public SizeU(Unit width, Unit height)
        {
            Width = width;
            Height = height;
        }

        public Unit Width { get; set; }
        public Unit Height { get; set; }
    }

    public struct PointU
    {
        public PointU(Unit x, Unit y)
        {
            X = x;
            Y = y;
        }

        public Unit X { get; set; }
        public Unit Y { get; set; }
    }

    public struct MarginsU
    {
        public MarginsU(Unit left, Unit right, Unit top, Unit bottom)
        {
            Left = left;
            Right = right;
            Top = top;
            Bottom = bottom;
        }

        public Unit Left { get; set; }
        public Unit Right { get; set; }
        public Unit Top { get; set; }
        public Unit Bottom { get; set; }
    }
}
