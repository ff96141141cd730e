// Stand-in for Telerik.Windows.Controls.DataVisualization's barcodes: every linear type draws Code 39 bars of its Text with the text beneath (in a Viewbox); QR and PDF417 draw their text in a frame.
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PDF417ClassLibrary
{
    public enum EncodingMode
    {
        Text,
        Byte,
        Numeric
    }
}

namespace QRClassLibrary.Modes
{
    public enum CodeMode
    {
        Numeric,
        Alphanumeric,
        Byte,
        Kanji
    }
}

namespace Telerik.Windows.Controls.Barcode
{
    /// <summary>Base of the barcode controls: Text is what is encoded.</summary>
    public abstract class BarcodeBase : Control
    {
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(BarcodeBase), new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.AffectsRender, (d, e) => ((BarcodeBase)d).Rebuild()));
        public static readonly DependencyProperty ShowChecksumProperty = DependencyProperty.Register(nameof(ShowChecksum), typeof(bool), typeof(BarcodeBase), new PropertyMetadata(false, (d, e) => ((BarcodeBase)d).Rebuild()));
        public static readonly DependencyProperty RenderChecksumProperty = DependencyProperty.Register(nameof(RenderChecksum), typeof(bool), typeof(BarcodeBase), new PropertyMetadata(false, (d, e) => ((BarcodeBase)d).Rebuild()));
        public static readonly DependencyProperty RestrictAspectRatioProperty = DependencyProperty.Register(nameof(RestrictAspectRatio), typeof(bool), typeof(BarcodeBase), new PropertyMetadata(false, (d, e) => ((BarcodeBase)d).Rebuild()));

        /// <summary>Holds the drawing.</summary>
        protected readonly ContentPresenter Host = new ContentPresenter();

        protected BarcodeBase()
        {
            var template = new ControlTemplate(GetType());
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BackgroundProperty, Brushes.White);
            var host = new FrameworkElementFactory(typeof(ContentPresenter));
            host.SetValue(ContentPresenter.ContentProperty, Host);
            border.AppendChild(host);
            template.VisualTree = border;
            Template = template;
            Rebuild();
        }

        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
        public bool ShowChecksum { get => (bool)GetValue(ShowChecksumProperty); set => SetValue(ShowChecksumProperty, value); }
        public bool RenderChecksum { get => (bool)GetValue(RenderChecksumProperty); set => SetValue(RenderChecksumProperty, value); }
        public bool RestrictAspectRatio { get => (bool)GetValue(RestrictAspectRatioProperty); set => SetValue(RestrictAspectRatioProperty, value); }

        /// <summary>Builds the drawing: bars in a Viewbox, then the text in a Viewbox beneath.</summary>
        protected virtual void Rebuild()
        {
            var text = Text ?? string.Empty;
            var checksum = Code39.Checksum(text);
            var encoded = RenderChecksum && checksum != null ? text + checksum : text;
            var panel = new DockPanel();
            var caption = new Viewbox { Child = new TextBlock { Text = ShowChecksum && checksum != null ? text + checksum : text, Margin = new Thickness(2, 0, 2, 0) }, Height = 14 };
            DockPanel.SetDock(caption, Dock.Bottom);
            panel.Children.Add(caption);
            panel.Children.Add(new Viewbox { Stretch = RestrictAspectRatio ? Stretch.Uniform : Stretch.Fill, Child = Code39.Draw(encoded) });
            Host.Content = panel;
        }
    }

    /// <summary>Code 39 patterns (wide/narrow bars and gaps), start/stop '*'.</summary>
    internal static class Code39
    {
        private const string Alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%*";
        private static readonly string[] Patterns =
        {
            "nnnwwnwnn", "wnnwnnnnw", "nnwwnnnnw", "wnwwnnnnn", "nnnwwnnnw", "wnnwwnnnn", "nnwwwnnnn", "nnnwnnwnw", "wnnwnnwnn", "nnwwnnwnn",
            "wnnnnwnnw", "nnwnnwnnw", "wnwnnwnnn", "nnnnwwnnw", "wnnnwwnnn", "nnwnwwnnn", "nnnnnwwnw", "wnnnnwwnn", "nnwnnwwnn", "nnnnwwwnn",
            "wnnnnnnww", "nnwnnnnww", "wnwnnnnwn", "nnnnwnnww", "wnnnwnnwn", "nnwnwnnwn", "nnnnnnwww", "wnnnnnwwn", "nnwnnnwwn", "nnnnwnwwn",
            "wwnnnnnnw", "nwwnnnnnw", "wwwnnnnnn", "nwnnwnnnw", "wwnnwnnnn", "nwwnwnnnn", "nwnnnnwnw", "wwnnnnwnn", "nwwnnnwnn", "nwnwnwnnn",
            "nwnwnnnwn", "nwnnnwnwn", "nnnwnwnwn", "nwnnwnwnn"
        };

        /// <summary>The modulo-43 check character, or Nothing when the text has characters outside Code 39.</summary>
        public static string Checksum(string text)
        {
            int sum = 0;
            foreach (char c in text.ToUpperInvariant())
            {
                int i = Alphabet.IndexOf(c);
                if (i < 0 || c == '*') return null;
                sum += i;
            }
            return Alphabet[sum % 43].ToString();
        }

        public static FrameworkElement Draw(string text)
        {
            var symbols = new List<int> { Alphabet.IndexOf('*') };
            foreach (char c in text.ToUpperInvariant())
            {
                int i = Alphabet.IndexOf(c);
                if (i >= 0 && c != '*') symbols.Add(i);
            }
            symbols.Add(Alphabet.IndexOf('*'));
            var geometry = new GeometryGroup();
            double x = 0;
            foreach (var s in symbols)
            {
                var p = Patterns[s];
                for (int k = 0; k < p.Length; k++)
                {
                    double w = p[k] == 'w' ? 3 : 1;
                    if (k % 2 == 0) geometry.Children.Add(new RectangleGeometry(new Rect(x, 0, w, 40)));
                    x += w;
                }
                x += 1;
            }
            return new System.Windows.Shapes.Path { Data = geometry, Fill = Brushes.Black, Width = x, Height = 40, Stretch = Stretch.Fill };
        }
    }

    /// <summary>Base of the two-dimensional codes: draws its text in a square frame.</summary>
    public abstract class Barcode2DBase : BarcodeBase
    {
        protected override void Rebuild()
        {
            // This stub shows Text as wrapped characters in a bordered box and draws no modules.
            // Telerik's QR and PDF417 controls draw the actual two-dimensional symbol.
            var frame = new Border
            {
                BorderBrush = Brushes.Black,
                BorderThickness = new Thickness(2),
                Padding = new Thickness(4),
                Child = new TextBlock { Text = Text ?? string.Empty, TextWrapping = TextWrapping.Wrap, FontFamily = new FontFamily("Consolas") }
            };
            Host.Content = new Viewbox { Child = frame };
        }
    }
}

namespace Telerik.Windows.Controls
{
    using Telerik.Windows.Controls.Barcode;

    /// <summary>
    /// Every linear barcode class here draws Code 39 bars of Text through BarcodeBase.Rebuild,
    /// whatever its name. In Telerik, each class encodes its own symbology, such as Code 128,
    /// EAN-13 or Postnet.
    /// </summary>
    public class RadBarcode11 : BarcodeBase { }
    public class RadBarcode128 : BarcodeBase { }
    public class RadBarcode128A : BarcodeBase { }
    public class RadBarcode128B : BarcodeBase { }
    public class RadBarcode128C : BarcodeBase { }
    public class RadBarcode25Interleaved : BarcodeBase { }
    public class RadBarcode25Standard : BarcodeBase { }
    public class RadBarcode39 : BarcodeBase { }
    public class RadBarcode39Extended : BarcodeBase { }
    public class RadBarcode93 : BarcodeBase { }
    public class RadBarcode93Extended : BarcodeBase { }
    public class RadBarcodeCodebar : BarcodeBase { }
    public class RadBarcodeEAN13 : BarcodeBase { }
    public class RadBarcodeEAN8 : BarcodeBase { }
    public class RadBarcodeMSI : BarcodeBase { }
    public class RadBarcodePostnet : BarcodeBase { }
    public class RadBarcodeUPCA : BarcodeBase { }
    public class RadBarcodeUPCE : BarcodeBase { }
    public class RadBarcodeUPCSupplement2 : BarcodeBase { }
    public class RadBarcodeUPCSupplement5 : BarcodeBase { }

    /// <summary>PDF417 code of Text.</summary>
    public class RadBarcodePDF417 : Barcode2DBase
    {
        /// <summary>
        /// Only stored in this stub; the drawing never reads it. In Telerik, it selects how the
        /// PDF417 symbol encodes Text.
        /// </summary>
        public PDF417ClassLibrary.EncodingMode EncodingMode { get; set; } = PDF417ClassLibrary.EncodingMode.Text;
    }

    /// <summary>QR code of Text.</summary>
    public class RadBarcodeQR : Barcode2DBase
    {
        /// <summary>
        /// Mode and Version are only stored in this stub and leave the drawing unchanged. In
        /// Telerik, they set the QR encoding mode and the symbol version.
        /// </summary>
        public QRClassLibrary.Modes.CodeMode Mode { get; set; } = QRClassLibrary.Modes.CodeMode.Byte;
        public int Version { get; set; } = 1;
    }
}
