// Stand-in for Telerik.Windows.Controls.Docking: RadDocking lays split containers out docked around a document host (floating ones in tool windows); no drag-docking.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Telerik.Windows.Controls.Docking;

namespace Telerik.Windows.Controls.Docking
{
    public enum DockState
    {
        DockedLeft,
        DockedBottom,
        DockedRight,
        DockedTop,
        FloatingDockable,
        FloatingOnly
    }

    public enum DockPosition
    {
        Center,
        Left,
        Top,
        Right,
        Bottom
    }

    /// <summary>Holds the docking's document content; the containers in it have it as Parent.</summary>
    public class DocumentHost : ContentControl { }

    /// <summary>A window that holds a floating split container.</summary>
    public class ToolWindow : Window
    {
        public ToolWindow()
        {
            WindowStyle = WindowStyle.ToolWindow;
            ShowInTaskbar = false;
        }

        /// <summary>Place among the open tool windows, front-most last.</summary>
        public int GetZIndex()
        {
            var windows = Application.Current?.Windows.OfType<ToolWindow>().ToList() ?? new List<ToolWindow>();
            return Math.Max(0, windows.IndexOf(this));
        }
    }

    public static class DockingLogicalTreeHelper
    {
        /// <summary>The tool window a floating element sits in, or Nothing.</summary>
        public static ToolWindow GetParentToolWindow(DependencyObject element)
        {
            return element.GetParents().OfType<ToolWindow>().FirstOrDefault() ?? Window.GetWindow(element) as ToolWindow;
        }
    }

    /// <summary>Which drop targets the docking compass shows.</summary>
    public class Compass
    {
        public bool IsLeftIndicatorVisible { get; set; } = true;
        public bool IsTopIndicatorVisible { get; set; } = true;
        public bool IsRightIndicatorVisible { get; set; } = true;
        public bool IsBottomIndicatorVisible { get; set; } = true;
        public bool IsCenterIndicatorVisible { get; set; } = true;
    }

    public class PreviewShowCompassEventArgs : RoutedEventArgs
    {
        public PreviewShowCompassEventArgs(RoutedEvent routedEvent, object source, Compass compass) : base(routedEvent, source) { Compass = compass; }
        public Compass Compass { get; }
        public bool Canceled { get; set; }
    }
}

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Docked split containers around an optional document host: Items are the root split
    /// containers; each docks by RadDocking.DockState (or its InitialPosition), floating ones open in
    /// a ToolWindow at FloatingLocation/FloatingSize.
    /// </summary>
    [ContentProperty("Items")]
    public class RadDocking : ContentControl
    {
        public static readonly DependencyProperty SerializationTagProperty = DependencyProperty.RegisterAttached("SerializationTag", typeof(string), typeof(RadDocking));
        public static readonly DependencyProperty DockStateProperty = DependencyProperty.RegisterAttached("DockState", typeof(DockState), typeof(RadDocking), new PropertyMetadata(DockState.DockedLeft, OnLayoutAttachedChanged));
        public static readonly DependencyProperty FloatingSizeProperty = DependencyProperty.RegisterAttached("FloatingSize", typeof(Size), typeof(RadDocking), new PropertyMetadata(new Size(300, 200)));
        public static readonly DependencyProperty FloatingLocationProperty = DependencyProperty.RegisterAttached("FloatingLocation", typeof(Point), typeof(RadDocking), new PropertyMetadata(new Point(100, 100)));
        public static readonly DependencyProperty DocumentHostProperty = DependencyProperty.Register(nameof(DocumentHost), typeof(object), typeof(RadDocking), new PropertyMetadata(null, (d, e) => ((RadDocking)d).Rebuild()));
        public static readonly DependencyProperty HasDocumentHostProperty = DependencyProperty.Register(nameof(HasDocumentHost), typeof(bool), typeof(RadDocking), new PropertyMetadata(true, (d, e) => ((RadDocking)d).Rebuild()));

        /// <summary>
        /// This stub registers the event but never raises it, because it has no drag-docking.
        /// Telerik raises it while a pane is dragged, so the handler can hide compass indicators or
        /// cancel.
        /// </summary>
        public static readonly RoutedEvent PreviewShowCompassEvent = EventManager.RegisterRoutedEvent(nameof(PreviewShowCompass), RoutingStrategy.Bubble, typeof(EventHandler<PreviewShowCompassEventArgs>), typeof(RadDocking));

        private readonly DockPanel _root = new DockPanel { LastChildFill = true };
        private readonly DocumentHost _documentHost = new DocumentHost();
        private readonly Dictionary<RadSplitContainer, ToolWindow> _floating = new Dictionary<RadSplitContainer, ToolWindow>();

        public RadDocking()
        {
            Items = new ObservableCollection<object>();
            Items.CollectionChanged += (s, e) => Rebuild();
            Content = _root;
        }

        public static string GetSerializationTag(DependencyObject element) => (string)element.GetValue(SerializationTagProperty);
        public static void SetSerializationTag(DependencyObject element, string value) => element.SetValue(SerializationTagProperty, value);

        /// <summary>The dock state set on the element, else its InitialPosition when it is a split container.</summary>
        public static DockState GetDockState(DependencyObject element)
        {
            if (element.ReadLocalValue(DockStateProperty) == DependencyProperty.UnsetValue && element is RadSplitContainer c && c.ReadLocalValue(RadSplitContainer.InitialPositionProperty) != DependencyProperty.UnsetValue)
                return c.InitialPosition;
            return (DockState)element.GetValue(DockStateProperty);
        }

        public static void SetDockState(DependencyObject element, DockState value) => element.SetValue(DockStateProperty, value);
        public static Size GetFloatingSize(DependencyObject element) => (Size)element.GetValue(FloatingSizeProperty);
        public static void SetFloatingSize(DependencyObject element, Size value) => element.SetValue(FloatingSizeProperty, value);
        public static Point GetFloatingLocation(DependencyObject element) => (Point)element.GetValue(FloatingLocationProperty);
        public static void SetFloatingLocation(DependencyObject element, Point value) => element.SetValue(FloatingLocationProperty, value);

        public ObservableCollection<object> Items { get; }

        public object DocumentHost { get => GetValue(DocumentHostProperty); set => SetValue(DocumentHostProperty, value); }
        public bool HasDocumentHost { get => (bool)GetValue(HasDocumentHostProperty); set => SetValue(HasDocumentHostProperty, value); }

        /// <summary>The root split containers, docked and floating.</summary>
        public IList<RadSplitContainer> SplitContainers => Items.OfType<RadSplitContainer>().ToList();

        /// <summary>Every pane in the docking, in tree order.</summary>
        public IEnumerable<RadPane> Panes => Items.OfType<DependencyObject>().Concat(new[] { _documentHost }).SelectMany(PanesIn).ToList();

        public event EventHandler<PreviewShowCompassEventArgs> PreviewShowCompass { add => AddHandler(PreviewShowCompassEvent, value); remove => RemoveHandler(PreviewShowCompassEvent, value); }

        private static IEnumerable<RadPane> PanesIn(DependencyObject element)
        {
            if (element is RadPane pane) return new[] { pane };
            if (element is ItemsControl items) return items.Items.OfType<DependencyObject>().SelectMany(PanesIn);
            if (element is ContentControl content && content.Content is DependencyObject inner) return PanesIn(inner);
            return Enumerable.Empty<RadPane>();
        }

        private static void OnLayoutAttachedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is FrameworkElement fe && fe.Parent is DockPanel panel && panel.Parent is RadDocking docking) docking.Rebuild();
        }

        internal void Rebuild()
        {
            _root.Children.Clear();
            // Floating tool windows are closed and recreated on every rebuild, so a tool window
            // moved or resized by the user goes back to the attached FloatingLocation and
            // FloatingSize whenever Items, DockState, DocumentHost or HasDocumentHost changes.
            foreach (var window in _floating.Values) { window.Content = null; window.Close(); }
            _floating.Clear();
            foreach (var item in Items)
            {
                if (item is RadSplitContainer container)
                {
                    var state = GetDockState(container);
                    if (state == DockState.FloatingDockable || state == DockState.FloatingOnly)
                    {
                        var size = GetFloatingSize(container);
                        var at = GetFloatingLocation(container);
                        var window = new ToolWindow { Content = container, Width = size.Width, Height = size.Height, Left = at.X, Top = at.Y, Owner = Window.GetWindow(this) };
                        _floating[container] = window;
                        if (IsLoaded) window.Show();
                        continue;
                    }
                    DockPanel.SetDock(container, state == DockState.DockedRight ? Dock.Right : state == DockState.DockedTop ? Dock.Top : state == DockState.DockedBottom ? Dock.Bottom : Dock.Left);
                }
                if (item is UIElement element) _root.Children.Add(element);
            }
            _documentHost.Content = null;
            if (HasDocumentHost)
            {
                _documentHost.Content = DocumentHost;
                _root.Children.Add(_documentHost);
            }
            else if (_root.Children.Count > 0)
            {
                // Without a document host the last docked container takes the remaining room.
                _root.LastChildFill = true;
            }
        }

        protected override void OnVisualParentChanged(DependencyObject oldParent)
        {
            base.OnVisualParentChanged(oldParent);
            Loaded -= ShowFloating;
            Loaded += ShowFloating;
        }

        private void ShowFloating(object sender, RoutedEventArgs e)
        {
            foreach (var window in _floating.Values)
            {
                if (window.Owner == null) window.Owner = Window.GetWindow(this);
                if (!window.IsVisible) window.Show();
            }
        }
    }

    /// <summary>
    /// Lays its items side by side (Horizontal) or stacked (Vertical) in proportion to each item's
    /// ProportionalStackPanel.RelativeSize.
    /// </summary>
    public class RadSplitContainer : ItemsControl
    {
        public static readonly DependencyProperty OrientationProperty = DependencyProperty.Register(nameof(Orientation), typeof(Orientation), typeof(RadSplitContainer), new PropertyMetadata(Orientation.Horizontal));
        public static readonly DependencyProperty InitialPositionProperty = DependencyProperty.Register(nameof(InitialPosition), typeof(DockState), typeof(RadSplitContainer), new PropertyMetadata(DockState.DockedLeft));

        /// <summary>
        /// This stub has no splitters between the items, so users cannot resize them. The items
        /// keep the proportions from their RelativeSize. In Telerik, the split container puts
        /// draggable resize splitters between its items.
        /// </summary>
        public RadSplitContainer()
        {
            var panel = new FrameworkElementFactory(typeof(ProportionalStackPanel));
            panel.SetBinding(ProportionalStackPanel.OrientationProperty, new System.Windows.Data.Binding(nameof(Orientation)) { Source = this });
            ItemsPanel = new ItemsPanelTemplate(panel);
        }

        public Orientation Orientation { get => (Orientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }
        public DockState InitialPosition { get => (DockState)GetValue(InitialPositionProperty); set => SetValue(InitialPositionProperty, value); }

        /// <summary>The split container this one sits in, or Nothing at the root.</summary>
        public RadSplitContainer ParentContainer => Parent as RadSplitContainer;

        protected override bool IsItemItsOwnContainerOverride(object item) => item is UIElement;
    }

    /// <summary>A tab group of panes.</summary>
    public class RadPaneGroup : TabControl
    {
        /// <summary>Adds a pane; positions other than Center also add it to this group (no drag-docking in the stand-in).</summary>
        public void AddItem(RadPane pane, DockPosition dockPosition)
        {
            // The dockPosition argument is ignored. For a position other than Center, Telerik
            // docks the pane in a new group on that side of this one rather than adding it as
            // another tab here.
            Items.Add(pane);
            SelectedItem = pane;
        }

        /// <summary>Takes the group out of the split container (or other items control) that holds it.</summary>
        public void RemoveFromParent()
        {
            if (Parent is ItemsControl owner) owner.Items.Remove(this);
            else if (Parent is Panel panel) panel.Children.Remove(this);
        }
    }

    /// <summary>A pane: a tab in a RadPaneGroup. Header falls back to Title.</summary>
    public class RadPane : TabItem
    {
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register(nameof(Title), typeof(object), typeof(RadPane), new PropertyMetadata(null, (d, e) => { var p = (RadPane)d; if (p.Header == null) p.Header = e.NewValue; p.ShowTitleInHeader(); }));
        /// <summary>
        /// CanFloat, CanUserClose and CanUserPin are only stored in this stub and change nothing.
        /// The stub has no float, close or pin buttons for them to enable or disable, unlike
        /// Telerik's pane header.
        /// </summary>
        public static readonly DependencyProperty CanFloatProperty = DependencyProperty.Register(nameof(CanFloat), typeof(bool), typeof(RadPane), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserCloseProperty = DependencyProperty.Register(nameof(CanUserClose), typeof(bool), typeof(RadPane), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserPinProperty = DependencyProperty.Register(nameof(CanUserPin), typeof(bool), typeof(RadPane), new PropertyMetadata(true));

        public object Title { get => GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
        public bool CanFloat { get => (bool)GetValue(CanFloatProperty); set => SetValue(CanFloatProperty, value); }
        public bool CanUserClose { get => (bool)GetValue(CanUserCloseProperty); set => SetValue(CanUserCloseProperty, value); }
        public bool CanUserPin { get => (bool)GetValue(CanUserPinProperty); set => SetValue(CanUserPinProperty, value); }
        public static readonly DependencyProperty TitleTemplateProperty = DependencyProperty.Register(nameof(TitleTemplate), typeof(DataTemplate), typeof(RadPane), new PropertyMetadata(null, (d, e) => ((RadPane)d).ShowTitleInHeader()));
        public static readonly DependencyProperty ContextMenuTemplateProperty = DependencyProperty.Register(nameof(ContextMenuTemplate), typeof(DataTemplate), typeof(RadPane));
        /// <summary>
        /// Setting IsHidden to true leaves the tab showing in this stub, whereas Telerik hides a
        /// pane whose IsHidden is true.
        /// </summary>
        public static readonly DependencyProperty IsHiddenProperty = DependencyProperty.Register(nameof(IsHidden), typeof(bool), typeof(RadPane), new PropertyMetadata(false));
        public DataTemplate TitleTemplate { get => (DataTemplate)GetValue(TitleTemplateProperty); set => SetValue(TitleTemplateProperty, value); }
        public DataTemplate ContextMenuTemplate { get => (DataTemplate)GetValue(ContextMenuTemplateProperty); set => SetValue(ContextMenuTemplateProperty, value); }
        public bool IsHidden { get => (bool)GetValue(IsHiddenProperty); set => SetValue(IsHiddenProperty, value); }

        /// <summary>The stand-in has no title bar: a pane with a TitleTemplate shows its Title through that template in its tab header.</summary>
        private void ShowTitleInHeader()
        {
            if (TitleTemplate == null) return;
            HeaderTemplate = TitleTemplate;
            Header = Title;
        }

        /// <summary>Takes the pane out of its group.</summary>
        public void RemoveFromParent()
        {
            if (Parent is ItemsControl owner) owner.Items.Remove(this);
        }
    }

    public class RadDocumentPane : RadPane { }

    /// <summary>Stacks children in proportion to their RelativeSize (width when horizontal, height when vertical).</summary>
    public class ProportionalStackPanel : Panel
    {
        public static readonly DependencyProperty OrientationProperty = DependencyProperty.Register(nameof(Orientation), typeof(Orientation), typeof(ProportionalStackPanel), new FrameworkPropertyMetadata(Orientation.Horizontal, FrameworkPropertyMetadataOptions.AffectsMeasure));
        public static readonly DependencyProperty RelativeSizeProperty = DependencyProperty.RegisterAttached("RelativeSize", typeof(Size), typeof(ProportionalStackPanel), new FrameworkPropertyMetadata(new Size(100, 100), FrameworkPropertyMetadataOptions.AffectsParentMeasure));

        public static Size GetRelativeSize(DependencyObject element) => (Size)element.GetValue(RelativeSizeProperty);
        public static void SetRelativeSize(DependencyObject element, Size value) => element.SetValue(RelativeSizeProperty, value);

        public Orientation Orientation { get => (Orientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }

        private IEnumerable<Tuple<UIElement, Rect>> Slots(Size size)
        {
            var children = InternalChildren.Cast<UIElement>().Where(c => c.Visibility != Visibility.Collapsed).ToList();
            bool horizontal = Orientation == Orientation.Horizontal;
            double total = children.Sum(c => { var r = GetRelativeSize(c); return Math.Max(0.0001, horizontal ? r.Width : r.Height); });
            double offset = 0;
            foreach (var c in children)
            {
                var r = GetRelativeSize(c);
                double share = Math.Max(0.0001, horizontal ? r.Width : r.Height) / total;
                double length = (horizontal ? size.Width : size.Height) * share;
                // A length that is infinite or NaN falls back to the child's desired size, for
                // example when the panel is arranged with no finite extent.
                if (double.IsInfinity(length) || double.IsNaN(length)) length = horizontal ? c.DesiredSize.Width : c.DesiredSize.Height;
                yield return Tuple.Create(c, horizontal ? new Rect(offset, 0, length, size.Height) : new Rect(0, offset, size.Width, length));
                offset += length;
            }
        }

        protected override Size MeasureOverride(Size availableSize)
        {
            double w = 0, h = 0;
            bool horizontal = Orientation == Orientation.Horizontal;
            foreach (UIElement c in InternalChildren)
            {
                c.Measure(availableSize);
                if (horizontal) { w += c.DesiredSize.Width; h = Math.Max(h, c.DesiredSize.Height); }
                else { h += c.DesiredSize.Height; w = Math.Max(w, c.DesiredSize.Width); }
            }
            return new Size(double.IsInfinity(availableSize.Width) ? w : Math.Min(w, availableSize.Width), double.IsInfinity(availableSize.Height) ? h : Math.Min(h, availableSize.Height));
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            foreach (var slot in Slots(finalSize)) slot.Item1.Arrange(slot.Item2);
            return finalSize;
        }
    }
}
