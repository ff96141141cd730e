// Stand-in for Telerik.Windows.Controls.GridView's columns (GridViewColumn, GridViewBoundColumnBase, GridViewDataColumn, GridViewCheckBoxColumn, GridViewSelectColumn), built on WPF DataGridColumn.
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// A DataGrid column: shows CellTemplate when given; IsVisible, IsSortable, IsResizable and
    /// HeaderCellStyle follow onto the DataGrid's Visibility, CanUserSort, CanUserResize and HeaderStyle.
    /// </summary>
    [RuntimeNameProperty("Name")]
    public class GridViewColumn : DataGridColumn
    {
        public static readonly DependencyProperty CellTemplateProperty = DependencyProperty.Register(nameof(CellTemplate), typeof(DataTemplate), typeof(GridViewColumn));
        public static readonly DependencyProperty CellEditTemplateProperty = DependencyProperty.Register(nameof(CellEditTemplate), typeof(DataTemplate), typeof(GridViewColumn));
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register(nameof(IsVisible), typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true, (d, e) => ((GridViewColumn)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));
        /// <summary>
        /// IsFilterable is only stored in this stub and turns no filtering UI on or off, while in
        /// Telerik's GridViewColumn, False hides the column's filtering control.
        /// </summary>
        public static readonly DependencyProperty IsFilterableProperty = DependencyProperty.Register(nameof(IsFilterable), typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true));
        public static readonly DependencyProperty IsSortableProperty = DependencyProperty.Register(nameof(IsSortable), typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true, (d, e) => ((GridViewColumn)d).CanUserSort = (bool)e.NewValue));
        public static readonly DependencyProperty IsResizableProperty = DependencyProperty.Register(nameof(IsResizable), typeof(bool), typeof(GridViewColumn), new PropertyMetadata(true, (d, e) => ((GridViewColumn)d).CanUserResize = (bool)e.NewValue));
        public static readonly DependencyProperty HeaderCellStyleProperty = DependencyProperty.Register(nameof(HeaderCellStyle), typeof(Style), typeof(GridViewColumn), new PropertyMetadata(null, (d, e) => ((GridViewColumn)d).HeaderStyle = (Style)e.NewValue));
        public static readonly DependencyProperty UniqueNameProperty = DependencyProperty.Register(nameof(UniqueName), typeof(string), typeof(GridViewColumn));
        public static readonly DependencyProperty TextAlignmentProperty = DependencyProperty.Register(nameof(TextAlignment), typeof(TextAlignment), typeof(GridViewColumn), new PropertyMetadata(TextAlignment.Left));
        public static readonly DependencyProperty HeaderTextAlignmentProperty = DependencyProperty.Register(nameof(HeaderTextAlignment), typeof(TextAlignment), typeof(GridViewColumn), new PropertyMetadata(TextAlignment.Left, OnHeaderTextAlignmentChanged));
        public static readonly DependencyProperty HorizontalHeaderContentAlignmentProperty = DependencyProperty.Register(nameof(HorizontalHeaderContentAlignment), typeof(HorizontalAlignment), typeof(GridViewColumn), new PropertyMetadata(HorizontalAlignment.Left, (d, e) => ((GridViewColumn)d).SetHeaderAlignment((HorizontalAlignment)e.NewValue)));
        public static readonly DependencyProperty HorizontalAlignmentProperty = DependencyProperty.Register(nameof(HorizontalAlignment), typeof(HorizontalAlignment), typeof(GridViewColumn), new PropertyMetadata(HorizontalAlignment.Stretch));

        public string Name { get; set; }

        /// <summary>The grid the column belongs to.</summary>
        public RadGridView DataControl { get; internal set; }

        public BindingExpression GetBindingExpression(DependencyProperty dp) => BindingOperations.GetBindingExpression(this, dp);

        /// <summary>Removes the grid's filters on this column's member.</summary>
        public void ClearFilters()
        {
            if (DataControl == null) return;
            var member = FilterMember;
            foreach (var f in DataControl.FilterDescriptors.OfType<Telerik.Windows.Data.FilterDescriptor>().Where(f => f.Member == member).ToList())
                DataControl.FilterDescriptors.Remove(f);
        }

        /// <summary>The member the column filters and sorts on.</summary>
        protected virtual string FilterMember => SortMemberPath;

        /// <summary>The column's sort as the grid's SortingState (DataGrid's SortDirection underneath).</summary>
        public SortingState SortingState
        {
            get => SortDirection == null ? SortingState.None : SortDirection == System.ComponentModel.ListSortDirection.Ascending ? SortingState.Ascending : SortingState.Descending;
            set => SortDirection = value == SortingState.None ? (System.ComponentModel.ListSortDirection?)null : value == SortingState.Ascending ? System.ComponentModel.ListSortDirection.Ascending : System.ComponentModel.ListSortDirection.Descending;
        }
        public DataTemplate CellTemplate { get => (DataTemplate)GetValue(CellTemplateProperty); set => SetValue(CellTemplateProperty, value); }
        public DataTemplate CellEditTemplate { get => (DataTemplate)GetValue(CellEditTemplateProperty); set => SetValue(CellEditTemplateProperty, value); }
        public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
        public bool IsFilterable { get => (bool)GetValue(IsFilterableProperty); set => SetValue(IsFilterableProperty, value); }
        public bool IsSortable { get => (bool)GetValue(IsSortableProperty); set => SetValue(IsSortableProperty, value); }
        public bool IsResizable { get => (bool)GetValue(IsResizableProperty); set => SetValue(IsResizableProperty, value); }
        public Style HeaderCellStyle { get => (Style)GetValue(HeaderCellStyleProperty); set => SetValue(HeaderCellStyleProperty, value); }
        public string UniqueName { get => (string)GetValue(UniqueNameProperty); set => SetValue(UniqueNameProperty, value); }
        public TextAlignment TextAlignment { get => (TextAlignment)GetValue(TextAlignmentProperty); set => SetValue(TextAlignmentProperty, value); }
        public TextAlignment HeaderTextAlignment { get => (TextAlignment)GetValue(HeaderTextAlignmentProperty); set => SetValue(HeaderTextAlignmentProperty, value); }
        public HorizontalAlignment HorizontalHeaderContentAlignment { get => (HorizontalAlignment)GetValue(HorizontalHeaderContentAlignmentProperty); set => SetValue(HorizontalHeaderContentAlignmentProperty, value); }
        /// <summary>Where the cell content sits across the cell.</summary>
        public HorizontalAlignment HorizontalAlignment { get => (HorizontalAlignment)GetValue(HorizontalAlignmentProperty); set => SetValue(HorizontalAlignmentProperty, value); }

        private static void OnHeaderTextAlignmentChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var align = (TextAlignment)e.NewValue;
            ((GridViewColumn)d).SetHeaderAlignment(align == TextAlignment.Right ? HorizontalAlignment.Right : align == TextAlignment.Center ? HorizontalAlignment.Center : HorizontalAlignment.Left);
        }

        private void SetHeaderAlignment(HorizontalAlignment alignment)
        {
            var style = new Style(typeof(System.Windows.Controls.Primitives.DataGridColumnHeader), HeaderStyle);
            style.Setters.Add(new Setter(Control.HorizontalContentAlignmentProperty, alignment));
            HeaderStyle = style;
        }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            return TemplateElement(CellTemplate, dataItem) ?? new ContentPresenter();
        }

        /// <summary>Places generated cell content by HorizontalAlignment.</summary>
        protected FrameworkElement Aligned(FrameworkElement element)
        {
            if (HorizontalAlignment != HorizontalAlignment.Stretch) element.HorizontalAlignment = HorizontalAlignment;
            return element;
        }

        protected override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem)
        {
            return TemplateElement(CellEditTemplate ?? CellTemplate, dataItem) ?? new ContentPresenter();
        }

        protected static FrameworkElement TemplateElement(DataTemplate template, object dataItem)
        {
            if (template == null) return null;
            var presenter = new ContentPresenter { ContentTemplate = template };
            presenter.SetBinding(ContentPresenter.ContentProperty, new Binding());
            return presenter;
        }
    }

    /// <summary>A column bound to DataMemberBinding; sorts by the binding's path unless SortMemberPath says otherwise.</summary>
    public class GridViewBoundColumnBase : GridViewColumn
    {
        private BindingBase _dataMemberBinding;

        public static readonly DependencyProperty DataFormatStringProperty = DependencyProperty.Register(nameof(DataFormatString), typeof(string), typeof(GridViewBoundColumnBase));

        public BindingBase DataMemberBinding
        {
            get => _dataMemberBinding;
            set
            {
                _dataMemberBinding = value;
                if (string.IsNullOrEmpty(SortMemberPath) && value is Binding b && b.Path != null) SortMemberPath = b.Path.Path;
                ClipboardContentBinding = value;
            }
        }

        public string DataFormatString { get => (string)GetValue(DataFormatStringProperty); set => SetValue(DataFormatStringProperty, value); }

        protected virtual BindingBase DisplayBinding()
        {
            if (string.IsNullOrEmpty(DataFormatString) || !(DataMemberBinding is Binding b)) return DataMemberBinding;
            return new Binding { Path = b.Path, Mode = BindingMode.OneWay, Converter = b.Converter, ConverterParameter = b.ConverterParameter, StringFormat = DataFormatString };
        }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            var templated = TemplateElement(CellTemplate, dataItem);
            if (templated != null) return Aligned(templated);
            var text = new TextBlock { TextAlignment = TextAlignment, Margin = new Thickness(2, 0, 2, 0), VerticalAlignment = VerticalAlignment.Center };
            if (DataMemberBinding != null) text.SetBinding(TextBlock.TextProperty, DisplayBinding());
            return Aligned(text);
        }

        protected override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem)
        {
            var templated = TemplateElement(CellEditTemplate, dataItem);
            if (templated != null) return templated;
            var box = new TextBox { TextAlignment = TextAlignment };
            if (DataMemberBinding != null) box.SetBinding(TextBox.TextProperty, DataMemberBinding);
            return box;
        }

        protected override object PrepareCellForEdit(FrameworkElement editingElement, RoutedEventArgs editingEventArgs)
        {
            if (editingElement is TextBox box)
            {
                box.Focus();
                box.SelectAll();
                return box.Text;
            }
            return null;
        }
    }

    public class GridViewDataColumn : GridViewBoundColumnBase { }

    /// <summary>A check box bound to DataMemberBinding; it can be ticked only while the cell is being edited.</summary>
    public class GridViewCheckBoxColumn : GridViewBoundColumnBase
    {
        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem) => CreateCheckBox(false);

        protected override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem) => CreateCheckBox(true);

        private CheckBox CreateCheckBox(bool editing)
        {
            var box = new CheckBox { IsHitTestVisible = editing, Focusable = editing, HorizontalAlignment = HorizontalAlignment == HorizontalAlignment.Stretch ? HorizontalAlignment.Center : HorizontalAlignment, VerticalAlignment = VerticalAlignment.Center };
            if (DataMemberBinding != null) box.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, DataMemberBinding);
            return box;
        }
    }

    /// <summary>A check box per row that selects the row.</summary>
    public class GridViewSelectColumn : GridViewColumn
    {
        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            var box = new CheckBox { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
            box.SetBinding(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty,
                new Binding(nameof(DataGridRow.IsSelected)) { RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(DataGridRow), 1), Mode = BindingMode.TwoWay });
            return box;
        }

        protected override FrameworkElement GenerateEditingElement(DataGridCell cell, object dataItem) => GenerateElement(cell, dataItem);
    }
}
