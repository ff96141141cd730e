// Stand-in for Telerik.Windows.Controls.Input's RadDateTimePicker and RadTimePicker: a text box with a calendar and time list drop-down.
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;

namespace Telerik.Windows.Controls
{
    public enum InputMode
    {
        DatePicker,
        TimePicker,
        DateTimePicker
    }

    public enum DateTimePickerFormat
    {
        Short,
        Long
    }

    public enum CalendarOpenMode
    {
        Normal,
        Resize
    }

    /// <summary>
    /// Picks a date and/or time. SelectedValue is the whole value; SelectedDate and SelectedTime are
    /// its parts; DateTimeText is the text shown and typed (parsed with Culture when the box loses focus
    /// or Enter is pressed). Raises SelectionChanged when SelectedValue changes.
    /// </summary>
    [TemplatePart(Name = "PART_TextBox", Type = typeof(TextBox))]
    public class RadDateTimePicker : Control
    {
        public static readonly DependencyProperty SelectedValueProperty = DependencyProperty.Register(nameof(SelectedValue), typeof(DateTime?), typeof(RadDateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedValueChanged, CoerceSelectedValue));
        public static readonly DependencyProperty SelectedDateProperty = DependencyProperty.Register(nameof(SelectedDate), typeof(DateTime?), typeof(RadDateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedDateChanged));
        public static readonly DependencyProperty SelectedTimeProperty = DependencyProperty.Register(nameof(SelectedTime), typeof(TimeSpan?), typeof(RadDateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedTimeChanged));
        public static readonly DependencyProperty DateTimeTextProperty = DependencyProperty.Register(nameof(DateTimeText), typeof(string), typeof(RadDateTimePicker), new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty DisplayDateStartProperty = DependencyProperty.Register(nameof(DisplayDateStart), typeof(DateTime?), typeof(RadDateTimePicker), new PropertyMetadata(null, (d, e) => d.CoerceValue(SelectedValueProperty)));
        public static readonly DependencyProperty DisplayDateEndProperty = DependencyProperty.Register(nameof(DisplayDateEnd), typeof(DateTime?), typeof(RadDateTimePicker), new PropertyMetadata(null, (d, e) => d.CoerceValue(SelectedValueProperty)));
        public static readonly DependencyProperty CultureProperty = DependencyProperty.Register(nameof(Culture), typeof(CultureInfo), typeof(RadDateTimePicker), new PropertyMetadata(null, (d, e) => ((RadDateTimePicker)d).UpdateText()));
        public static readonly DependencyProperty InputModeProperty = DependencyProperty.Register(nameof(InputMode), typeof(InputMode), typeof(RadDateTimePicker), new PropertyMetadata(InputMode.DateTimePicker, (d, e) => ((RadDateTimePicker)d).UpdateText()));
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register(nameof(IsOpen), typeof(bool), typeof(RadDateTimePicker), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty IsClockOpenProperty = DependencyProperty.Register(nameof(IsClockOpen), typeof(bool), typeof(RadDateTimePicker), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty IsClockVisibleProperty = DependencyProperty.Register(nameof(IsClockVisible), typeof(bool), typeof(RadDateTimePicker), new PropertyMetadata(true));
        public static readonly DependencyProperty CalendarOpenModeProperty = DependencyProperty.Register(nameof(CalendarOpenMode), typeof(CalendarOpenMode), typeof(RadDateTimePicker), new PropertyMetadata(CalendarOpenMode.Normal));
        public static readonly DependencyProperty SelectedValueFormatProperty = DependencyProperty.Register(nameof(SelectedValueFormat), typeof(DateTimePickerFormat), typeof(RadDateTimePicker), new PropertyMetadata(DateTimePickerFormat.Short, (d, e) => ((RadDateTimePicker)d).UpdateText()));

        public static readonly RoutedEvent SelectionChangedEvent = EventManager.RegisterRoutedEvent(nameof(SelectionChanged), RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadDateTimePicker));

        private const string TemplateXaml =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'>" +
            "<Grid><Grid.ColumnDefinitions><ColumnDefinition Width='*'/><ColumnDefinition Width='Auto'/></Grid.ColumnDefinitions>" +
            "<TextBox x:Name='PART_TextBox' VerticalContentAlignment='Center' IsEnabled='{TemplateBinding IsEnabled}'/>" +
            "<ToggleButton Grid.Column='1' Content='&#x25BE;' Padding='3,0' Focusable='False' IsChecked='{Binding IsOpen, RelativeSource={RelativeSource TemplatedParent}, Mode=TwoWay}'/>" +
            "<Popup x:Name='PART_Popup' StaysOpen='False' Placement='Bottom' IsOpen='{Binding IsOpen, RelativeSource={RelativeSource TemplatedParent}, Mode=TwoWay}'>" +
            "<Border Background='{x:Static SystemColors.WindowBrush}' BorderBrush='{x:Static SystemColors.ActiveBorderBrush}' BorderThickness='1'>" +
            "<StackPanel Orientation='Horizontal'><Calendar x:Name='PART_Calendar'/><ListBox x:Name='PART_Times' Height='170' MinWidth='80'/></StackPanel>" +
            "</Border></Popup></Grid></ControlTemplate>";

        private static ControlTemplate _template;
        private TextBox _textBox;
        private System.Windows.Controls.Calendar _calendar;
        private ListBox _times;
        private bool _syncing;

        public RadDateTimePicker()
        {
            // The template is set here as a local value, so any Template given by a Style is
            // ignored. Telerik's RadDateTimePicker takes its template from its theme style
            // instead.
            Template = _template ?? (_template = (ControlTemplate)XamlReader.Parse(TemplateXaml));
        }

        public DateTime? SelectedValue { get => (DateTime?)GetValue(SelectedValueProperty); set => SetValue(SelectedValueProperty, value); }
        public DateTime? SelectedDate { get => (DateTime?)GetValue(SelectedDateProperty); set => SetValue(SelectedDateProperty, value); }
        public TimeSpan? SelectedTime { get => (TimeSpan?)GetValue(SelectedTimeProperty); set => SetValue(SelectedTimeProperty, value); }
        public string DateTimeText { get => (string)GetValue(DateTimeTextProperty); set => SetValue(DateTimeTextProperty, value); }
        public DateTime? DisplayDateStart { get => (DateTime?)GetValue(DisplayDateStartProperty); set => SetValue(DisplayDateStartProperty, value); }
        public DateTime? DisplayDateEnd { get => (DateTime?)GetValue(DisplayDateEndProperty); set => SetValue(DisplayDateEndProperty, value); }
        public CultureInfo Culture { get => (CultureInfo)GetValue(CultureProperty); set => SetValue(CultureProperty, value); }
        public InputMode InputMode { get => (InputMode)GetValue(InputModeProperty); set => SetValue(InputModeProperty, value); }
        public bool IsOpen { get => (bool)GetValue(IsOpenProperty); set => SetValue(IsOpenProperty, value); }
        public bool IsClockOpen { get => (bool)GetValue(IsClockOpenProperty); set => SetValue(IsClockOpenProperty, value); }
        public bool IsClockVisible { get => (bool)GetValue(IsClockVisibleProperty); set => SetValue(IsClockVisibleProperty, value); }
        public CalendarOpenMode CalendarOpenMode { get => (CalendarOpenMode)GetValue(CalendarOpenModeProperty); set => SetValue(CalendarOpenModeProperty, value); }
        public DateTimePickerFormat SelectedValueFormat { get => (DateTimePickerFormat)GetValue(SelectedValueFormatProperty); set => SetValue(SelectedValueFormatProperty, value); }

        public event SelectionChangedEventHandler SelectionChanged { add => AddHandler(SelectionChangedEvent, value); remove => RemoveHandler(SelectionChangedEvent, value); }

        private CultureInfo EffectiveCulture => Culture ?? CultureInfo.CurrentCulture;

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            _textBox = GetTemplateChild("PART_TextBox") as TextBox;
            _calendar = GetTemplateChild("PART_Calendar") as System.Windows.Controls.Calendar;
            _times = GetTemplateChild("PART_Times") as ListBox;
            if (_textBox != null)
            {
                _textBox.SetBinding(TextBox.TextProperty, new Binding(nameof(DateTimeText)) { Source = this, Mode = BindingMode.TwoWay, UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
                _textBox.LostKeyboardFocus += (s, e) => ParseText();
                _textBox.KeyDown += (s, e) => { if (e.Key == Key.Enter) ParseText(); };
            }
            if (_calendar != null)
            {
                _calendar.Visibility = InputMode == InputMode.TimePicker ? Visibility.Collapsed : Visibility.Visible;
                _calendar.DisplayDateStart = DisplayDateStart;
                _calendar.DisplayDateEnd = DisplayDateEnd;
                _calendar.SelectedDate = SelectedValue?.Date;
                _calendar.SelectedDatesChanged += (s, e) =>
                {
                    if (_syncing || _calendar.SelectedDate == null) return;
                    var d = _calendar.SelectedDate.Value.Date;
                    SelectedValue = d + (SelectedValue?.TimeOfDay ?? TimeSpan.Zero);
                    if (InputMode == InputMode.DatePicker) IsOpen = false;
                };
            }
            if (_times != null)
            {
                _times.Visibility = InputMode == InputMode.DatePicker || !IsClockVisible ? Visibility.Collapsed : Visibility.Visible;
                // This stub always offers the same 48 half-hour times, from 00:00 to 23:30.
                // Telerik's RadDateTimePicker builds its clock items from properties such as
                // StartTime, EndTime and TimeInterval.
                _times.ItemsSource = Enumerable.Range(0, 48).Select(i => TimeSpan.FromMinutes(30 * i)).ToList();
                _times.ItemStringFormat = "hh\\:mm";
                _times.SelectionChanged += (s, e) =>
                {
                    if (_syncing || !(_times.SelectedItem is TimeSpan t)) return;
                    SelectedValue = (SelectedValue?.Date ?? DateTime.Today) + t;
                    IsOpen = false;
                };
            }
            UpdateText();
        }

        /// <summary>Reads DateTimeText into SelectedValue; text that does not parse restores the current value's text.</summary>
        private void ParseText()
        {
            var text = DateTimeText;
            if (string.IsNullOrWhiteSpace(text))
            {
                SelectedValue = null;
                return;
            }
            if (InputMode == InputMode.TimePicker && TimeSpan.TryParse(text, EffectiveCulture, out var time))
                SelectedValue = (SelectedValue?.Date ?? DateTime.Today) + time;
            else if (DateTime.TryParse(text, EffectiveCulture, DateTimeStyles.None, out var value))
                SelectedValue = InputMode == InputMode.TimePicker ? (SelectedValue?.Date ?? DateTime.Today) + value.TimeOfDay : value;
            UpdateText();
        }

        private void UpdateText()
        {
            var v = SelectedValue;
            string text;
            if (v == null) text = string.Empty;
            else
            {
                var f = EffectiveCulture.DateTimeFormat;
                string datePattern = SelectedValueFormat == DateTimePickerFormat.Long ? f.LongDatePattern : f.ShortDatePattern;
                switch (InputMode)
                {
                    case InputMode.DatePicker: text = v.Value.ToString(datePattern, EffectiveCulture); break;
                    case InputMode.TimePicker: text = v.Value.ToString(f.ShortTimePattern, EffectiveCulture); break;
                    default: text = v.Value.ToString(datePattern + " " + f.ShortTimePattern, EffectiveCulture); break;
                }
            }
            DateTimeText = text;
        }

        private static object CoerceSelectedValue(DependencyObject d, object value)
        {
            var p = (RadDateTimePicker)d;
            if (!(value is DateTime v)) return value;
            if (p.DisplayDateStart.HasValue && v < p.DisplayDateStart.Value) return p.DisplayDateStart.Value;
            if (p.DisplayDateEnd.HasValue && v > p.DisplayDateEnd.Value) return p.DisplayDateEnd.Value;
            return value;
        }

        private static void OnSelectedValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var p = (RadDateTimePicker)d;
            var v = (DateTime?)e.NewValue;
            p._syncing = true;
            try
            {
                p.SelectedDate = v?.Date;
                p.SelectedTime = v?.TimeOfDay;
                if (p._calendar != null) p._calendar.SelectedDate = v?.Date;
            }
            finally { p._syncing = false; }
            p.UpdateText();
            p.RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, e.OldValue == null ? new object[0] : new[] { e.OldValue }, v == null ? new object[0] : new object[] { v.Value }));
        }

        private static void OnSelectedDateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var p = (RadDateTimePicker)d;
            if (p._syncing) return;
            var date = (DateTime?)e.NewValue;
            p.SelectedValue = date == null ? (DateTime?)null : date.Value.Date + (p.SelectedValue?.TimeOfDay ?? TimeSpan.Zero);
        }

        private static void OnSelectedTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var p = (RadDateTimePicker)d;
            if (p._syncing) return;
            var time = (TimeSpan?)e.NewValue;
            if (time == null) { if (p.InputMode == InputMode.TimePicker) p.SelectedValue = null; return; }
            p.SelectedValue = (p.SelectedValue?.Date ?? DateTime.Today) + time.Value;
        }
    }

    /// <summary>A RadDateTimePicker that picks a time of day.</summary>
    public class RadTimePicker : RadDateTimePicker
    {
        public RadTimePicker()
        {
            InputMode = InputMode.TimePicker;
        }
    }
}
