// Stand-in for Telerik.Windows.Controls' general controls (split button, busy indicator, context menu, list box, window, theme manager).
using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace Telerik.Windows.Controls
{
    /// <summary>Selection change raised by the selector controls; it is a WPF SelectionChangedEventArgs too.</summary>
    public class SelectionChangeEventArgs : SelectionChangedEventArgs
    {
        public SelectionChangeEventArgs(RoutedEvent routedEvent, IList removedItems, IList addedItems)
            : base(routedEvent, removedItems ?? new object[0], addedItems ?? new object[0]) { }
    }

    /// <summary>A named look; the stand-in keeps the WPF look whatever the name.</summary>
    [TypeConverter(typeof(ThemeConverter))]
    public class Theme
    {
        public Theme(string name) { Name = name; }
        public string Name { get; }
        public override string ToString() => Name;
    }

    public class ThemeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) =>
            value is string s ? new Theme(s) : base.ConvertFrom(context, culture, value);
    }

    /// <summary>Holds the theme set on an element (attached property Theme).</summary>
    public static class StyleManager
    {
        public static readonly DependencyProperty ThemeProperty = DependencyProperty.RegisterAttached("Theme", typeof(Theme), typeof(StyleManager), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));
        public static Theme GetTheme(DependencyObject element) => (Theme)element.GetValue(ThemeProperty);
        public static void SetTheme(DependencyObject element, Theme value) => element.SetValue(ThemeProperty, value);
    }

    /// <summary>
    /// A button with a drop-down part: clicking the main part raises Click/Command, the arrow opens
    /// DropDownContent (or a list of ItemsSource when no content is given).
    /// </summary>
    [ContentProperty("Content")]
    public class RadSplitButton : Button
    {
        public static readonly DependencyProperty DropDownContentProperty = DependencyProperty.Register(nameof(DropDownContent), typeof(object), typeof(RadSplitButton));
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register(nameof(IsOpen), typeof(bool), typeof(RadSplitButton), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsOpenChanged));
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(RadSplitButton));

        public static readonly RoutedEvent DropDownOpeningEvent = EventManager.RegisterRoutedEvent(nameof(DropDownOpening), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadSplitButton));
        public static readonly RoutedEvent DropDownOpenedEvent = EventManager.RegisterRoutedEvent(nameof(DropDownOpened), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadSplitButton));
        public static readonly RoutedEvent DropDownClosedEvent = EventManager.RegisterRoutedEvent(nameof(DropDownClosed), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(RadSplitButton));

        private const string TemplateXaml =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'" +
            " xmlns:local='clr-namespace:Telerik.Windows.Controls;assembly=Telerik.Windows.Controls' TargetType='{x:Type local:RadSplitButton}'>" +
            "<Grid><Grid.ColumnDefinitions><ColumnDefinition Width='*'/><ColumnDefinition Width='Auto'/></Grid.ColumnDefinitions>" +
            "<Border Background='{TemplateBinding Background}' BorderBrush='{TemplateBinding BorderBrush}' BorderThickness='{TemplateBinding BorderThickness}' Grid.ColumnSpan='2'/>" +
            "<ContentPresenter Margin='{TemplateBinding Padding}' HorizontalAlignment='{TemplateBinding HorizontalContentAlignment}' VerticalAlignment='{TemplateBinding VerticalContentAlignment}' RecognizesAccessKey='True'/>" +
            "<ToggleButton x:Name='PART_DropDownButton' Grid.Column='1' Content='&#x25BE;' Padding='3,0' Focusable='False' IsChecked='{Binding IsOpen, RelativeSource={RelativeSource TemplatedParent}, Mode=TwoWay}'/>" +
            "<Popup x:Name='PART_Popup' StaysOpen='False' Placement='Bottom' IsOpen='{Binding IsOpen, RelativeSource={RelativeSource TemplatedParent}, Mode=TwoWay}'>" +
            "<Border Background='{x:Static SystemColors.WindowBrush}' BorderBrush='{x:Static SystemColors.ActiveBorderBrush}' BorderThickness='1'>" +
            "<ContentPresenter x:Name='PART_DropDownContent'/></Border></Popup></Grid></ControlTemplate>";

        private static readonly ControlTemplate DefaultTemplate = (ControlTemplate)XamlReader.Parse(TemplateXaml);

        static RadSplitButton()
        {
            TemplateProperty.OverrideMetadata(typeof(RadSplitButton), new FrameworkPropertyMetadata(DefaultTemplate));
        }

        public object DropDownContent { get => GetValue(DropDownContentProperty); set => SetValue(DropDownContentProperty, value); }
        public bool IsOpen { get => (bool)GetValue(IsOpenProperty); set => SetValue(IsOpenProperty, value); }
        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }

        public event RoutedEventHandler DropDownOpening { add => AddHandler(DropDownOpeningEvent, value); remove => RemoveHandler(DropDownOpeningEvent, value); }
        public event RoutedEventHandler DropDownOpened { add => AddHandler(DropDownOpenedEvent, value); remove => RemoveHandler(DropDownOpenedEvent, value); }
        public event RoutedEventHandler DropDownClosed { add => AddHandler(DropDownClosedEvent, value); remove => RemoveHandler(DropDownClosedEvent, value); }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (GetTemplateChild("PART_DropDownContent") is ContentPresenter presenter)
            {
                presenter.SetBinding(ContentPresenter.ContentProperty, new System.Windows.Data.Binding(nameof(DropDownContent)) { Source = this });
                if (DropDownContent == null && ItemsSource != null)
                {
                    var list = new ListBox();
                    list.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(ItemsSource)) { Source = this });
                    presenter.Content = list;
                }
            }
        }

        private static void OnIsOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var button = (RadSplitButton)d;
            if ((bool)e.NewValue)
            {
                button.RaiseEvent(new RoutedEventArgs(DropDownOpeningEvent, button));
                button.RaiseEvent(new RoutedEventArgs(DropDownOpenedEvent, button));
            }
            else
            {
                button.RaiseEvent(new RoutedEventArgs(DropDownClosedEvent, button));
            }
        }
    }

    /// <summary>Shows BusyContent over its content while IsBusy is set.</summary>
    public class RadBusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(nameof(IsBusy), typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(false));
        public static readonly DependencyProperty BusyContentProperty = DependencyProperty.Register(nameof(BusyContent), typeof(object), typeof(RadBusyIndicator));
        public static readonly DependencyProperty IsIndeterminateProperty = DependencyProperty.Register(nameof(IsIndeterminate), typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(true));
        public static readonly DependencyProperty ProgressValueProperty = DependencyProperty.Register(nameof(ProgressValue), typeof(double), typeof(RadBusyIndicator));

        private const string TemplateXaml =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' xmlns:local='clr-namespace:Telerik.Windows.Controls;assembly=Telerik.Windows.Controls'" +
            " TargetType='{x:Type local:RadBusyIndicator}'>" +
            "<Grid><ContentPresenter IsEnabled='{Binding IsBusy, RelativeSource={RelativeSource TemplatedParent}, Converter={x:Static local:InverseBoolean.Instance}}'/>" +
            "<Border x:Name='Overlay' Background='{TemplateBinding Background}' Visibility='{Binding IsBusy, RelativeSource={RelativeSource TemplatedParent}, Converter={x:Static local:BoolToVisibility.Instance}}'>" +
            "<StackPanel HorizontalAlignment='Center' VerticalAlignment='Center'>" +
            "<ContentPresenter Content='{TemplateBinding BusyContent}' HorizontalAlignment='Center' TextElement.Foreground='White'/>" +
            "<ProgressBar Width='150' Height='12' Margin='0,6,0,0' IsIndeterminate='{TemplateBinding IsIndeterminate}' Value='{TemplateBinding ProgressValue}'/>" +
            "</StackPanel></Border></Grid></ControlTemplate>";

        static RadBusyIndicator()
        {
            TemplateProperty.OverrideMetadata(typeof(RadBusyIndicator), new FrameworkPropertyMetadata((ControlTemplate)XamlReader.Parse(TemplateXaml)));
        }

        public bool IsBusy { get => (bool)GetValue(IsBusyProperty); set => SetValue(IsBusyProperty, value); }
        public object BusyContent { get => GetValue(BusyContentProperty); set => SetValue(BusyContentProperty, value); }
        public bool IsIndeterminate { get => (bool)GetValue(IsIndeterminateProperty); set => SetValue(IsIndeterminateProperty, value); }
        public double ProgressValue { get => (double)GetValue(ProgressValueProperty); set => SetValue(ProgressValueProperty, value); }
    }

    /// <summary>Converters the stand-in templates use.</summary>
    public sealed class InverseBoolean : System.Windows.Data.IValueConverter
    {
        public static readonly InverseBoolean Instance = new InverseBoolean();
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) => !(value is bool b && b);
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => !(value is bool b && b);
    }

    public sealed class BoolToVisibility : System.Windows.Data.IValueConverter
    {
        public static readonly BoolToVisibility Instance = new BoolToVisibility();
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) => value is bool b && b ? Visibility.Visible : Visibility.Collapsed;
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value is Visibility v && v == Visibility.Visible;
    }

    /// <summary>
    /// A context menu; attached to an element through RadContextMenu.ContextMenu, it becomes that
    /// element's ContextMenu and remembers the element in UIElement.
    /// </summary>
    public class RadContextMenu : ContextMenu
    {
        public static new readonly DependencyProperty ContextMenuProperty = DependencyProperty.RegisterAttached("ContextMenu", typeof(RadContextMenu), typeof(RadContextMenu), new PropertyMetadata(null, OnContextMenuChanged));
        public static readonly DependencyProperty UIElementProperty = DependencyProperty.Register(nameof(UIElement), typeof(UIElement), typeof(RadContextMenu));

        public static RadContextMenu GetContextMenu(DependencyObject element) => (RadContextMenu)element.GetValue(ContextMenuProperty);
        public static void SetContextMenu(DependencyObject element, RadContextMenu value) => element.SetValue(ContextMenuProperty, value);

        public UIElement UIElement { get => (UIElement)GetValue(UIElementProperty); set => SetValue(UIElementProperty, value); }

        private static void OnContextMenuChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is RadContextMenu menu)
            {
                menu.UIElement = d as UIElement;
                // The stub makes the menu the element's WPF ContextMenu, so WPF opens and closes
                // it. In Telerik, RadContextMenu is not a WPF ContextMenu: it opens itself when
                // the element it is attached to is clicked. When the attached value is cleared,
                // the element's ContextMenu is reset only if it still holds the old menu.
                if (d is FrameworkElement fe) fe.ContextMenu = menu;
            }
            else if (d is FrameworkElement fe && ReferenceEquals(fe.ContextMenu, e.OldValue))
            {
                fe.ContextMenu = null;
            }
        }
    }

    public class RadMenuItem : MenuItem { }

    public class RadListBox : ListBox { }

    /// <summary>What a dialog shows; read back by the dialog's content through RadWindow.DialogParameters.</summary>
    public class DialogParameters
    {
        public object Content { get; set; }
        public object Header { get; set; }
        public Window Owner { get; set; }
    }

    /// <summary>A window; carries the DialogParameters attached property for dialog content.</summary>
    public class RadWindow : Window
    {
        /// <summary>
        /// In this stub, the attached property only stores and inherits the parameters. Telerik's
        /// RadWindow also has static Alert, Confirm and Prompt methods that build and show a dialog
        /// from DialogParameters, and the stub has none of them.
        /// </summary>
        public static readonly DependencyProperty DialogParametersProperty = DependencyProperty.RegisterAttached("DialogParameters", typeof(DialogParameters), typeof(RadWindow), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));
        public static DialogParameters GetDialogParameters(DependencyObject element) => (DialogParameters)element.GetValue(DialogParametersProperty);
        public static void SetDialogParameters(DependencyObject element, DialogParameters value) => element.SetValue(DialogParametersProperty, value);
    }

    /// <summary>A ribbon toggle button: a ToggleButton with a small image and a size.</summary>
    public class RadRibbonToggleButton : ToggleButton
    {
        public static readonly DependencyProperty SmallImageProperty = DependencyProperty.Register(nameof(SmallImage), typeof(System.Windows.Media.ImageSource), typeof(RadRibbonToggleButton));
        public static readonly DependencyProperty SizeProperty = DependencyProperty.Register(nameof(Size), typeof(ButtonSize), typeof(RadRibbonToggleButton), new PropertyMetadata(ButtonSize.Large));
        public static readonly DependencyProperty OrientationProperty = DependencyProperty.Register(nameof(Orientation), typeof(Orientation), typeof(RadRibbonToggleButton), new PropertyMetadata(Orientation.Vertical));

        public System.Windows.Media.ImageSource SmallImage { get => (System.Windows.Media.ImageSource)GetValue(SmallImageProperty); set => SetValue(SmallImageProperty, value); }
        public ButtonSize Size { get => (ButtonSize)GetValue(SizeProperty); set => SetValue(SizeProperty, value); }
        public Orientation Orientation { get => (Orientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);
            // Size and Orientation are stored here but never change the layout. The only image
            // shown is SmallImage at 16 by 16, and only when Content is still null at
            // initialization. In Telerik, Size picks between the large and small image and their
            // layout.
            if (Content == null && SmallImage != null)
                Content = new Image { Source = SmallImage, Width = 16, Height = 16 };
        }
    }

    public enum ButtonSize
    {
        Small,
        Medium,
        Large
    }
}
