// Stand-in for Telerik Reporting's WPF report viewer (Telerik.ReportViewer.Wpf: ReportViewer, ViewMode).
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Telerik.Reporting;
using Telerik.Reporting.Processing;

namespace Telerik.ReportViewer.Wpf
{
    public enum ViewMode
    {
        Interactive,
        PrintPreview
    }

    /// <summary>
    /// Shows the report of its ReportSource as pages of text, laid out as the PDF renderer lays them out.
    /// In PrintPreview each page is drawn on a sheet with a border; Interactive shows the pages without sheets.
    /// </summary>
    public class ReportViewer : ContentControl
    {
        private ReportSource _reportSource;
        private ViewMode _viewMode;

        public ReportViewer()
        {
            Focusable = true;
        }

        public ViewMode ViewMode
        {
            get => _viewMode;
            set
            {
                _viewMode = value;
                ShowReport();
            }
        }

        public ReportSource ReportSource
        {
            get => _reportSource;
            set
            {
                _reportSource = value;
                ShowReport();
            }
        }

        private void ShowReport()
        {
            if (_reportSource == null)
            {
                Content = null;
                return;
            }
            const double scale = 96.0 / 72.0;
            var pages = new StackPanel { HorizontalAlignment = HorizontalAlignment.Center };
            try
            {
                foreach (var page in ReportEngine.Render(_reportSource))
                {
                    var canvas = new Canvas { Width = page.Width * scale, Height = page.Height * scale, Background = Brushes.White };
                    foreach (var f in page.Fragments)
                    {
                        // Each fragment is drawn as plain text in Arial at its own size, with no
                        // other styling. The Telerik Reporting viewer also draws the report's
                        // images, shapes, colors and borders.
                        var text = new TextBlock { Text = f.Text, FontFamily = new FontFamily("Arial"), FontSize = f.Size * scale };
                        Canvas.SetLeft(text, f.X * scale);
                        Canvas.SetTop(text, f.Y * scale);
                        canvas.Children.Add(text);
                    }
                    pages.Children.Add(_viewMode == ViewMode.PrintPreview
                        ? (UIElement)new Border { Child = canvas, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1), Margin = new Thickness(12) }
                        : canvas);
                }
            }
            catch (ReportProcessingException e)
            {
                pages.Children.Add(new TextBlock { Text = e.Message, Margin = new Thickness(12) });
            }
            Content = new ScrollViewer { Content = pages, Background = Brushes.LightGray, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto };
        }
    }
}
