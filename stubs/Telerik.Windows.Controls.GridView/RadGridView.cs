// Stand-in for Telerik.Windows.Controls.GridView's RadGridView, built on WPF DataGrid.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    public enum SortingState
    {
        None,
        Ascending,
        Descending
    }

    /// <summary>Which grid lines show; Both is horizontal and vertical.</summary>
    public enum GridLinesVisibility
    {
        None,
        Horizontal,
        Vertical,
        Both
    }

    /// <summary>When the grid shows IDataErrorInfo errors of its items.</summary>
    [Flags]
    public enum GridViewValidationMode
    {
        None = 0,
        InEditMode = 1,
        InViewMode = 2,
        Default = InEditMode | InViewMode
    }

    public enum GroupRenderMode
    {
        Nested,
        Flat
    }

    public enum ItemInsertBehavior
    {
        None,
        InsertNewRowAtTop,
        InsertNewRowAtBottom
    }

    public enum ColumnSortMode
    {
        Single,
        Multiple
    }

    /// <summary>A cell by its item and column.</summary>
    public class GridViewCellInfo
    {
        public GridViewCellInfo(object item, DataGridColumn column)
        {
            Item = item;
            Column = column;
        }

        public object Item { get; }
        public DataGridColumn Column { get; }
    }

    /// <summary>
    /// Raised before a column is sorted. Setting Cancel stops it; NewSortingState may be changed
    /// and is what the grid then applies (None, Ascending, Descending in turn).
    /// </summary>
    public class GridViewSortingEventArgs : DataGridSortingEventArgs
    {
        private bool _cancel;

        public GridViewSortingEventArgs(GridViewColumn column, SortingState oldState, SortingState newState) : base(column)
        {
            OldSortingState = oldState;
            NewSortingState = newState;
            // The grid applies NewSortingState itself, so DataGrid's own sort is always skipped.
            Handled = true;
        }

        public new GridViewColumn Column => (GridViewColumn)base.Column;
        public SortingState OldSortingState { get; }
        public SortingState NewSortingState { get; set; }
        public bool Cancel { get => _cancel; set => _cancel = value; }
    }

    /// <summary>The grid's columns, kept in step with DataGrid's own column list.</summary>
    public class GridViewColumnCollection : ObservableCollection<GridViewColumn>
    {
        private readonly ObservableCollection<DataGridColumn> _target;

        internal GridViewColumnCollection(ObservableCollection<DataGridColumn> target) { _target = target; }

        internal RadGridView Owner { get; set; }

        protected override void InsertItem(int index, GridViewColumn item)
        {
            item.DataControl = Owner;
            base.InsertItem(index, item);
            _target.Insert(Math.Min(index, _target.Count), item);
        }

        protected override void RemoveItem(int index)
        {
            _target.Remove(this[index]);
            base.RemoveItem(index);
        }

        protected override void SetItem(int index, GridViewColumn item)
        {
            int at = _target.IndexOf(this[index]);
            if (at >= 0) _target[at] = item; else _target.Add(item);
            base.SetItem(index, item);
        }

        protected override void ClearItems()
        {
            foreach (var c in this) _target.Remove(c);
            base.ClearItems();
        }
    }

    /// <summary>
    /// A DataGrid with descriptor collections (sort, filter, group) applied to its Items, typed
    /// GridViewColumn columns, GridViewRow/GridViewCell containers and the grid's own selection and
    /// sorting events (SelectionChanged hands a SelectionChangeEventArgs, Sorting a GridViewSortingEventArgs).
    /// </summary>
    public class RadGridView : DataGrid
    {
        public static new readonly DependencyProperty SelectionModeProperty = DependencyProperty.Register(nameof(SelectionMode), typeof(SelectionMode), typeof(RadGridView), new PropertyMetadata(SelectionMode.Single, OnSelectionModeChanged));
        public static new readonly DependencyProperty GridLinesVisibilityProperty = DependencyProperty.Register(nameof(GridLinesVisibility), typeof(GridLinesVisibility), typeof(RadGridView), new PropertyMetadata(GridLinesVisibility.Both, OnGridLinesChanged));
        /// <summary>
        /// ShowGroupPanel is only stored in this stub, and no group panel is drawn; in Telerik's
        /// RadGridView, it shows the panel above the grid that columns are dragged onto for
        /// grouping.
        /// </summary>
        public static readonly DependencyProperty ShowGroupPanelProperty = DependencyProperty.Register(nameof(ShowGroupPanel), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowColumnHeadersProperty = DependencyProperty.Register(nameof(ShowColumnHeaders), typeof(bool), typeof(RadGridView), new PropertyMetadata(true, OnHeadersChanged));
        public static readonly DependencyProperty RowIndicatorVisibilityProperty = DependencyProperty.Register(nameof(RowIndicatorVisibility), typeof(Visibility), typeof(RadGridView), new PropertyMetadata(Visibility.Visible, OnHeadersChanged));
        public static readonly DependencyProperty CanUserInsertRowsProperty = DependencyProperty.Register(nameof(CanUserInsertRows), typeof(bool), typeof(RadGridView), new PropertyMetadata(true, (d, e) => ((RadGridView)d).CanUserAddRows = (bool)e.NewValue));
        /// <summary>
        /// CanUserFreezeColumns is only stored in this stub, while in Telerik's RadGridView, it
        /// lets the user drag a splitter to freeze columns.
        /// </summary>
        public static readonly DependencyProperty CanUserFreezeColumnsProperty = DependencyProperty.Register(nameof(CanUserFreezeColumns), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        /// <summary>
        /// CanUserGroupColumns is only stored in this stub, so grouping comes only from
        /// GroupDescriptors; Telerik's RadGridView uses it to allow grouping by dragging a column
        /// header to the group panel.
        /// </summary>
        public static readonly DependencyProperty CanUserGroupColumnsProperty = DependencyProperty.Register(nameof(CanUserGroupColumns), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        public static readonly DependencyProperty CanUserSelectColumnsProperty = DependencyProperty.Register(nameof(CanUserSelectColumns), typeof(bool), typeof(RadGridView), new PropertyMetadata(false));
        public static readonly DependencyProperty CanUserSelectProperty = DependencyProperty.Register(nameof(CanUserSelect), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        /// <summary>
        /// IsFilteringAllowed (and IsFilterEnabled through it) is only stored in this stub, and no
        /// filtering UI follows it, while in Telerik's RadGridView, it turns the column filtering
        /// controls on or off; FilterDescriptors apply either way here.
        /// </summary>
        public static readonly DependencyProperty IsFilteringAllowedProperty = DependencyProperty.Register(nameof(IsFilteringAllowed), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        public static readonly DependencyProperty AutoExpandGroupsProperty = DependencyProperty.Register(nameof(AutoExpandGroups), typeof(bool), typeof(RadGridView), new PropertyMetadata(false));
        /// <summary>
        /// GroupRenderMode is only stored in this stub; groups always render as the Expander from
        /// CreateGroupStyle, while Telerik's RadGridView renders Flat and Nested differently.
        /// </summary>
        public static readonly DependencyProperty GroupRenderModeProperty = DependencyProperty.Register(nameof(GroupRenderMode), typeof(GroupRenderMode), typeof(RadGridView), new PropertyMetadata(GroupRenderMode.Nested));
        public static readonly DependencyProperty ItemInsertBehaviorProperty = DependencyProperty.Register(nameof(ItemInsertBehavior), typeof(ItemInsertBehavior), typeof(RadGridView), new PropertyMetadata(ItemInsertBehavior.InsertNewRowAtBottom));
        public static readonly DependencyProperty ColumnSortModeProperty = DependencyProperty.Register(nameof(ColumnSortMode), typeof(ColumnSortMode), typeof(RadGridView), new PropertyMetadata(ColumnSortMode.Single));
        public static readonly DependencyProperty SortingModeProperty = DependencyProperty.Register(nameof(SortingMode), typeof(ColumnSortMode), typeof(RadGridView), new PropertyMetadata(ColumnSortMode.Single));
        /// <summary>
        /// ShowColumnSortIndexes is only stored in this stub, so no sort order numbers appear on
        /// the headers, unlike Telerik's RadGridView when several columns are sorted.
        /// </summary>
        public static readonly DependencyProperty ShowColumnSortIndexesProperty = DependencyProperty.Register(nameof(ShowColumnSortIndexes), typeof(bool), typeof(RadGridView), new PropertyMetadata(false));
        public static readonly DependencyProperty ShowColumnReorderHintsProperty = DependencyProperty.Register(nameof(ShowColumnReorderHints), typeof(bool), typeof(RadGridView), new PropertyMetadata(true));
        public static readonly DependencyProperty EditTemplateProperty = DependencyProperty.Register(nameof(EditTemplate), typeof(DataTemplate), typeof(RadGridView), new PropertyMetadata(null, OnEditTemplateChanged));
        /// <summary>
        /// ValidatesOnDataErrors is only stored in this stub, and nothing here reads it, while
        /// Telerik's RadGridView uses it to decide when IDataErrorInfo errors show.
        /// </summary>
        public static readonly DependencyProperty ValidatesOnDataErrorsProperty = DependencyProperty.Register(nameof(ValidatesOnDataErrors), typeof(GridViewValidationMode), typeof(RadGridView), new PropertyMetadata(GridViewValidationMode.Default));

        public static readonly RoutedEvent DataLoadedEvent = EventManager.RegisterRoutedEvent(nameof(DataLoaded), RoutingStrategy.Bubble, typeof(EventHandler<EventArgs>), typeof(RadGridView));

        private readonly GridViewColumnCollection _columns;
        private readonly ObservableCollection<object> _selectedItems = new ObservableCollection<object>();
        private bool _syncingSelection;

        static RadGridView()
        {
            CommandManager.RegisterClassCommandBinding(typeof(RadGridView), new CommandBinding(GridViewCommands.Delete,
                (s, e) => DeleteCommand.Execute(e.Parameter, (RadGridView)s),
                (s, e) => e.CanExecute = DeleteCommand.CanExecute(e.Parameter, (RadGridView)s)));
        }

        public RadGridView()
        {
            base.SelectionMode = DataGridSelectionMode.Single;
            base.GridLinesVisibility = DataGridGridLinesVisibility.All;
            _columns = new GridViewColumnCollection(base.Columns) { Owner = this };
            SortDescriptors = new SortDescriptorCollection();
            FilterDescriptors = new FilterDescriptorCollection();
            GroupDescriptors = new GroupDescriptorCollection();
            SortDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
            FilterDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
            GroupDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
            GroupStyle.Add(CreateGroupStyle());
            _selectedItems.CollectionChanged += OnSelectedItemsChanged;
        }

        /// <summary>The selected items as a collection of objects (callers copy it with ToList), kept in step with the grid's selection both ways.</summary>
        public new ObservableCollection<object> SelectedItems => _selectedItems;

        /// <summary>The columns as the grid's own column type; they are DataGrid columns too.</summary>
        public new GridViewColumnCollection Columns => _columns;

        public SortDescriptorCollection SortDescriptors { get; }
        public FilterDescriptorCollection FilterDescriptors { get; }
        public GroupDescriptorCollection GroupDescriptors { get; }

        public new SelectionMode SelectionMode { get => (SelectionMode)GetValue(SelectionModeProperty); set => SetValue(SelectionModeProperty, value); }
        public new GridLinesVisibility GridLinesVisibility { get => (GridLinesVisibility)GetValue(GridLinesVisibilityProperty); set => SetValue(GridLinesVisibilityProperty, value); }
        public bool ShowGroupPanel { get => (bool)GetValue(ShowGroupPanelProperty); set => SetValue(ShowGroupPanelProperty, value); }
        public bool ShowColumnHeaders { get => (bool)GetValue(ShowColumnHeadersProperty); set => SetValue(ShowColumnHeadersProperty, value); }
        public Visibility RowIndicatorVisibility { get => (Visibility)GetValue(RowIndicatorVisibilityProperty); set => SetValue(RowIndicatorVisibilityProperty, value); }
        public bool CanUserInsertRows { get => (bool)GetValue(CanUserInsertRowsProperty); set => SetValue(CanUserInsertRowsProperty, value); }
        public bool CanUserFreezeColumns { get => (bool)GetValue(CanUserFreezeColumnsProperty); set => SetValue(CanUserFreezeColumnsProperty, value); }
        public bool CanUserGroupColumns { get => (bool)GetValue(CanUserGroupColumnsProperty); set => SetValue(CanUserGroupColumnsProperty, value); }
        public bool CanUserSelectColumns { get => (bool)GetValue(CanUserSelectColumnsProperty); set => SetValue(CanUserSelectColumnsProperty, value); }
        /// <summary>When False, clicks do not change the selection.</summary>
        public bool CanUserSelect { get => (bool)GetValue(CanUserSelectProperty); set => SetValue(CanUserSelectProperty, value); }
        public bool IsFilteringAllowed { get => (bool)GetValue(IsFilteringAllowedProperty); set => SetValue(IsFilteringAllowedProperty, value); }
        /// <summary>Whether group expanders start open.</summary>
        public bool AutoExpandGroups { get => (bool)GetValue(AutoExpandGroupsProperty); set => SetValue(AutoExpandGroupsProperty, value); }
        public GroupRenderMode GroupRenderMode { get => (GroupRenderMode)GetValue(GroupRenderModeProperty); set => SetValue(GroupRenderModeProperty, value); }
        public ItemInsertBehavior ItemInsertBehavior { get => (ItemInsertBehavior)GetValue(ItemInsertBehaviorProperty); set => SetValue(ItemInsertBehaviorProperty, value); }
        /// <summary>Multiple keeps earlier column sorts when another column is sorted.</summary>
        public ColumnSortMode ColumnSortMode { get => (ColumnSortMode)GetValue(ColumnSortModeProperty); set => SetValue(ColumnSortModeProperty, value); }
        public ColumnSortMode SortingMode { get => (ColumnSortMode)GetValue(SortingModeProperty); set => SetValue(SortingModeProperty, value); }
        public bool ShowColumnSortIndexes { get => (bool)GetValue(ShowColumnSortIndexesProperty); set => SetValue(ShowColumnSortIndexesProperty, value); }
        public bool ShowColumnReorderHints { get => (bool)GetValue(ShowColumnReorderHintsProperty); set => SetValue(ShowColumnReorderHintsProperty, value); }
        /// <summary>A form shown under the selected row for editing it.</summary>
        public DataTemplate EditTemplate { get => (DataTemplate)GetValue(EditTemplateProperty); set => SetValue(EditTemplateProperty, value); }
        public GridViewValidationMode ValidatesOnDataErrors { get => (GridViewValidationMode)GetValue(ValidatesOnDataErrorsProperty); set => SetValue(ValidatesOnDataErrorsProperty, value); }
        /// <summary>Same as IsReadOnly.</summary>
        public bool ReadOnly { get => IsReadOnly; set => IsReadOnly = value; }
        public bool IsFilterEnabled { get => IsFilteringAllowed; set => IsFilteringAllowed = value; }

        /// <summary>The realised cell of the current cell, or Nothing.</summary>
        public new GridViewCell CurrentCell
        {
            get
            {
                var info = base.CurrentCell;
                if (!info.IsValid) return null;
                var row = ItemContainerGenerator.ContainerFromItem(info.Item) as DataGridRow;
                return row?.ChildrenOfType<GridViewCell>().FirstOrDefault(c => c.Column == info.Column);
            }
        }

        public GridViewCellInfo CurrentCellInfo
        {
            get { var info = base.CurrentCell; return info.IsValid ? new GridViewCellInfo(info.Item, info.Column) : null; }
            set
            {
                base.CurrentCell = value == null ? default(DataGridCellInfo) : new DataGridCellInfo(value.Item, value.Column);
                if (value != null) ScrollIntoView(value.Item, value.Column);
                UpdateLayout();
            }
        }

        /// <summary>Re-reads the items from the source.</summary>
        public void Rebind() => Items.Refresh();

        /// <summary>Holds back re-sorting and re-filtering until the returned object is disposed.</summary>
        public IDisposable DeferRefresh() => Items.DeferRefresh();

        public event EventHandler<EventArgs> DataLoaded { add => AddHandler(DataLoadedEvent, value); remove => RemoveHandler(DataLoadedEvent, value); }

        protected override DependencyObject GetContainerForItemOverride() => new GridViewRow();

        protected override bool IsItemItsOwnContainerOverride(object item) => item is GridViewRow;

        protected override void OnItemsSourceChanged(System.Collections.IEnumerable oldValue, System.Collections.IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            ApplyDescriptors();
            Dispatcher.BeginInvoke(new Action(() => RaiseEvent(new RoutedEventArgs(DataLoadedEvent, this))), System.Windows.Threading.DispatcherPriority.Loaded);
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            if (!_syncingSelection)
            {
                _syncingSelection = true;
                try
                {
                    foreach (var item in e.RemovedItems) _selectedItems.Remove(item);
                    foreach (var item in e.AddedItems) if (!_selectedItems.Contains(item)) _selectedItems.Add(item);
                }
                finally { _syncingSelection = false; }
            }
            base.OnSelectionChanged(e is SelectionChangeEventArgs ? e : new SelectionChangeEventArgs(e.RoutedEvent, e.RemovedItems, e.AddedItems));
        }

        private void OnSelectedItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (_syncingSelection) return;
            _syncingSelection = true;
            try
            {
                if (base.SelectionMode == DataGridSelectionMode.Single)
                {
                    SelectedItem = _selectedItems.LastOrDefault();
                }
                else
                {
                    base.SelectedItems.Clear();
                    foreach (var item in _selectedItems) base.SelectedItems.Add(item);
                }
            }
            finally { _syncingSelection = false; }
        }

        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            var source = e.OriginalSource as DependencyObject;
            if (!CanUserSelect && source != null && source.ParentOfType<DataGridRow>() != null && source.GetVisualParent<System.Windows.Controls.Primitives.ButtonBase>() == null)
            {
                Focus();
                e.Handled = true;
                return;
            }
            base.OnPreviewMouseLeftButtonDown(e);
        }

        /// <summary>Raises Sorting with the next state of the column (None, Ascending, Descending in turn) and applies what the handlers leave.</summary>
        protected override void OnSorting(DataGridSortingEventArgs eventArgs)
        {
            if (!(eventArgs.Column is GridViewColumn column))
            {
                base.OnSorting(eventArgs);
                return;
            }
            var old = column.SortingState;
            var next = old == SortingState.None ? SortingState.Ascending : old == SortingState.Ascending ? SortingState.Descending : SortingState.None;
            var args = new GridViewSortingEventArgs(column, old, next);
            base.OnSorting(args);
            eventArgs.Handled = true;
            if (args.Cancel) return;
            bool keepOthers = ColumnSortMode == ColumnSortMode.Multiple || SortingMode == ColumnSortMode.Multiple || (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
            ApplyColumnSort(column, args.NewSortingState, keepOthers);
        }

        private void ApplyColumnSort(GridViewColumn column, SortingState state, bool keepOthers)
        {
            string path = column.SortMemberPath;
            using (Items.DeferRefresh())
            {
                if (!keepOthers)
                {
                    foreach (var other in base.Columns.Where(c => c != column)) other.SortDirection = null;
                    SortDescriptors.Clear();
                }
                foreach (var existing in SortDescriptors.Where(s => s.Member == path).ToList()) SortDescriptors.Remove(existing);
                column.SortDirection = state == SortingState.None ? (ListSortDirection?)null : state == SortingState.Ascending ? ListSortDirection.Ascending : ListSortDirection.Descending;
                if (state != SortingState.None && !string.IsNullOrEmpty(path))
                    SortDescriptors.Add(new SortDescriptor { Member = path, SortDirection = column.SortDirection.Value });
            }
        }

        private void ApplyDescriptors()
        {
            DescriptorViewAdapter.Apply(Items, FilterDescriptors, SortDescriptors, GroupDescriptors);
            foreach (var column in _columns)
            {
                var sort = SortDescriptors.FirstOrDefault(s => !string.IsNullOrEmpty(s.Member) && s.Member == column.SortMemberPath);
                column.SortDirection = sort?.SortDirection;
            }
        }

        private GroupStyle CreateGroupStyle()
        {
            var expander = new FrameworkElementFactory(typeof(Expander));
            expander.SetBinding(Expander.HeaderProperty, new Binding("Name"));
            expander.SetBinding(Expander.IsExpandedProperty, new Binding(nameof(AutoExpandGroups)) { Source = this, Mode = BindingMode.OneWay });
            expander.AppendChild(new FrameworkElementFactory(typeof(ItemsPresenter)));
            var container = new Style(typeof(GroupItem));
            container.Setters.Add(new Setter(TemplateProperty, new ControlTemplate(typeof(GroupItem)) { VisualTree = expander }));
            return new GroupStyle { ContainerStyle = container };
        }

        /// <summary>
        /// Multiple and Extended both become DataGrid's Extended here, so in this stub a plain
        /// click replaces the selection in Multiple mode too, whereas Telerik's Multiple toggles a
        /// row on each click without Ctrl.
        /// </summary>
        private static void OnSelectionModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((DataGrid)d).SelectionMode = (SelectionMode)e.NewValue == SelectionMode.Single ? DataGridSelectionMode.Single : DataGridSelectionMode.Extended;
        }

        private static void OnGridLinesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            switch ((GridLinesVisibility)e.NewValue)
            {
                case GridLinesVisibility.None: ((DataGrid)d).GridLinesVisibility = DataGridGridLinesVisibility.None; break;
                case GridLinesVisibility.Horizontal: ((DataGrid)d).GridLinesVisibility = DataGridGridLinesVisibility.Horizontal; break;
                case GridLinesVisibility.Vertical: ((DataGrid)d).GridLinesVisibility = DataGridGridLinesVisibility.Vertical; break;
                default: ((DataGrid)d).GridLinesVisibility = DataGridGridLinesVisibility.All; break;
            }
        }

        private static void OnHeadersChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var grid = (RadGridView)d;
            var headers = DataGridHeadersVisibility.None;
            if (grid.ShowColumnHeaders) headers |= DataGridHeadersVisibility.Column;
            if (grid.RowIndicatorVisibility == Visibility.Visible) headers |= DataGridHeadersVisibility.Row;
            grid.HeadersVisibility = headers;
        }

        private static void OnEditTemplateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var grid = (RadGridView)d;
            grid.RowDetailsTemplate = (DataTemplate)e.NewValue;
            grid.RowDetailsVisibilityMode = e.NewValue == null ? DataGridRowDetailsVisibilityMode.Collapsed : DataGridRowDetailsVisibilityMode.VisibleWhenSelected;
        }
    }

    /// <summary>The grid's ItemsSource property under its base-class name.</summary>
    public static class DataControl
    {
        public static readonly DependencyProperty ItemsSourceProperty = ItemsControl.ItemsSourceProperty;
    }

    /// <summary>Commands the grid answers; Delete removes the selected rows.</summary>
    public static class GridViewCommands
    {
        public static readonly RoutedUICommand Delete = new RoutedUICommand("Delete", nameof(Delete), typeof(GridViewCommands));
    }
}
