// Stand-in for Telerik.Windows.Controls.Input's combo box, auto-complete box, colour editor/picker and masked date-time input.
using System;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// This stub adds nothing to WPF's ComboBox. Telerik's RadComboBox has its own features, such
    /// as IsFilteringEnabled.
    /// </summary>
    public class RadComboBox : ComboBox { }

    /// <summary>
    /// An editable combo box: SearchText is the typed text and narrows the drop-down to items that
    /// contain it; with AllowFreeInputText False, leaving the box keeps only text that names an item.
    /// </summary>
    public class RadAutoCompleteBox : ComboBox
    {
        public static readonly DependencyProperty SearchTextProperty = DependencyProperty.Register(nameof(SearchText), typeof(string), typeof(RadAutoCompleteBox),
            new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSearchTextChanged));
        public static readonly DependencyProperty AllowFreeInputTextProperty = DependencyProperty.Register(nameof(AllowFreeInputText), typeof(bool), typeof(RadAutoCompleteBox), new PropertyMetadata(true));

        public RadAutoCompleteBox()
        {
            IsEditable = true;
            IsTextSearchEnabled = false;
            SetBinding(TextProperty, new Binding(nameof(SearchText)) { Source = this, Mode = BindingMode.TwoWay, UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
        }

        public string SearchText { get => (string)GetValue(SearchTextProperty); set => SetValue(SearchTextProperty, value); }
        public bool AllowFreeInputText { get => (bool)GetValue(AllowFreeInputTextProperty); set => SetValue(AllowFreeInputTextProperty, value); }

        private static void OnSearchTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = (RadAutoCompleteBox)d;
            var text = (string)e.NewValue ?? string.Empty;
            box.Items.Filter = text.Length == 0 ? null : new Predicate<object>(item => Convert.ToString(item, CultureInfo.CurrentCulture)?.IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0);
            if (box.IsKeyboardFocusWithin && text.Length > 0 && !box.Items.IsEmpty) box.IsDropDownOpen = true;
        }

        protected override void OnLostKeyboardFocus(System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            if (IsKeyboardFocusWithin || AllowFreeInputText) return;
            var match = ItemsSource?.Cast<object>().FirstOrDefault(i => string.Equals(Convert.ToString(i, CultureInfo.CurrentCulture), SearchText, StringComparison.CurrentCultureIgnoreCase));
            SearchText = match == null ? string.Empty : Convert.ToString(match, CultureInfo.CurrentCulture);
        }
    }

    /// <summary>Picks a colour from the named colours; SelectedColor is the choice.</summary>
    public class RadColorEditor : Control
    {
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(nameof(SelectedColor), typeof(Color), typeof(RadColorEditor),
            new FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadColorEditor)d).OnSelectedColorChanged()));

        public static readonly RoutedEvent SelectedColorChangedEvent = EventManager.RegisterRoutedEvent(nameof(SelectedColorChanged), RoutingStrategy.Bubble, typeof(EventHandler), typeof(RadColorEditor));

        public RadColorEditor()
        {
            var palette = new ListBox { MaxHeight = 200, MinWidth = 160 };
            palette.ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(WrapPanel)));
            ScrollViewer.SetHorizontalScrollBarVisibility(palette, ScrollBarVisibility.Disabled);
            var swatch = new FrameworkElementFactory(typeof(Border));
            swatch.SetValue(WidthProperty, 16.0);
            swatch.SetValue(HeightProperty, 16.0);
            swatch.SetBinding(Border.BackgroundProperty, new Binding());
            palette.ItemTemplate = new DataTemplate { VisualTree = swatch };
            // The palette here is only the brushes named on Brushes. Telerik's RadColorEditor also
            // has a spectrum editor for any colour.
            palette.ItemsSource = typeof(Brushes).GetProperties(BindingFlags.Public | BindingFlags.Static).Select(p => (SolidColorBrush)p.GetValue(null)).ToList();
            palette.SelectionChanged += (s, e) => { if (palette.SelectedItem is SolidColorBrush b) SelectedColor = b.Color; };
            var template = new ControlTemplate(GetType());
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BackgroundProperty, new TemplateBindingExtension(BackgroundProperty));
            var host = new FrameworkElementFactory(typeof(ContentPresenter));
            host.SetValue(ContentPresenter.ContentProperty, palette);
            border.AppendChild(host);
            template.VisualTree = border;
            Template = template;
        }

        public Color SelectedColor { get => (Color)GetValue(SelectedColorProperty); set => SetValue(SelectedColorProperty, value); }

        public event EventHandler SelectedColorChanged { add => AddHandler(SelectedColorChangedEvent, value); remove => RemoveHandler(SelectedColorChangedEvent, value); }

        protected virtual void OnSelectedColorChanged() => RaiseEvent(new RoutedEventArgs(SelectedColorChangedEvent, this));
    }

    /// <summary>A RadColorEditor for forms.</summary>
    public class RadColorPicker : RadColorEditor { }

    /// <summary>A text box for a date/time value shown and typed in the Mask format (e.g. HH:mm).</summary>
    public class RadMaskedDateTimeInput : TextBox
    {
        public static readonly DependencyProperty MaskProperty = DependencyProperty.Register(nameof(Mask), typeof(string), typeof(RadMaskedDateTimeInput), new PropertyMetadata(null, (d, e) => ((RadMaskedDateTimeInput)d).UpdateText()));
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(DateTime?), typeof(RadMaskedDateTimeInput),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadMaskedDateTimeInput)d).UpdateText()));

        public string Mask { get => (string)GetValue(MaskProperty); set => SetValue(MaskProperty, value); }
        public DateTime? Value { get => (DateTime?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }

        private void UpdateText()
        {
            Text = Value == null ? string.Empty : string.IsNullOrEmpty(Mask) ? Value.Value.ToString(CultureInfo.CurrentCulture) : Value.Value.ToString(Mask, CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// The text is only read when focus leaves, with no mask kept while typing. Telerik's
        /// masked input keeps the text to its mask as the user types.
        /// </summary>
        protected override void OnLostKeyboardFocus(System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            if (string.IsNullOrWhiteSpace(Text)) Value = null;
            else if (!string.IsNullOrEmpty(Mask) && DateTime.TryParseExact(Text, Mask, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, out var exact))
                Value = (Value?.Date ?? exact.Date) + exact.TimeOfDay;
            else if (DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.None, out var parsed)) Value = parsed;
            UpdateText();
        }
    }
}
