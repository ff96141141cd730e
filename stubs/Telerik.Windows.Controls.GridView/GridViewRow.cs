// Stand-in for Telerik.Windows.Controls.GridView's row and cell containers (GridViewRow, GridViewCell), built on DataGridRow and DataGridCell.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace Telerik.Windows.Controls.GridView
{
    /// <summary>A DataGrid row whose cells are GridViewCells.</summary>
    public class GridViewRow : DataGridRow
    {
        private const string TemplateXaml =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'" +
            " xmlns:gv='clr-namespace:Telerik.Windows.Controls.GridView;assembly=Telerik.Windows.Controls.GridView' TargetType='{x:Type gv:GridViewRow}'>" +
            "<Border Background='{TemplateBinding Background}' BorderBrush='{TemplateBinding BorderBrush}' BorderThickness='{TemplateBinding BorderThickness}' SnapsToDevicePixels='True'>" +
            "<SelectiveScrollingGrid><SelectiveScrollingGrid.ColumnDefinitions><ColumnDefinition Width='Auto'/><ColumnDefinition Width='*'/></SelectiveScrollingGrid.ColumnDefinitions>" +
            "<SelectiveScrollingGrid.RowDefinitions><RowDefinition Height='*'/><RowDefinition Height='Auto'/></SelectiveScrollingGrid.RowDefinitions>" +
            "<gv:GridViewCellsPresenter Grid.Column='1' ItemsPanel='{TemplateBinding ItemsPanel}' SnapsToDevicePixels='{TemplateBinding SnapsToDevicePixels}'/>" +
            "<DataGridDetailsPresenter Grid.Column='1' Grid.Row='1' Visibility='{TemplateBinding DetailsVisibility}'" +
            " SelectiveScrollingGrid.SelectiveScrollingOrientation='{Binding AreRowDetailsFrozen, ConverterParameter={x:Static SelectiveScrollingOrientation.Vertical}, Converter={x:Static DataGrid.RowDetailsScrollingConverter}, RelativeSource={RelativeSource AncestorType={x:Type DataGrid}}}'/>" +
            "<DataGridRowHeader Grid.RowSpan='2' SelectiveScrollingGrid.SelectiveScrollingOrientation='Vertical'" +
            " Visibility='{Binding HeadersVisibility, ConverterParameter={x:Static DataGridHeadersVisibility.Row}, Converter={x:Static DataGrid.HeadersVisibilityConverter}, RelativeSource={RelativeSource AncestorType={x:Type DataGrid}}}'/>" +
            "</SelectiveScrollingGrid></Border></ControlTemplate>";

        private static ControlTemplate _template;

        public GridViewRow()
        {
            // This stub gives every row the same template, parsed from the XAML string on first
            // use and then reused, built for WPF's DataGrid row with its details and row header.
            // Telerik's GridViewRow is its own control and not a DataGridRow.
            Template = _template ?? (_template = (ControlTemplate)XamlReader.Parse(TemplateXaml));
        }
    }

    /// <summary>Makes GridViewCells for a GridViewRow.</summary>
    public class GridViewCellsPresenter : DataGridCellsPresenter
    {
        protected override DependencyObject GetContainerForItemOverride() => new GridViewCell();
    }

    /// <summary>A DataGrid cell; IsInEditMode is DataGrid's IsEditing, IsCurrent tells whether it is the grid's current cell.</summary>
    public class GridViewCell : DataGridCell
    {
        /// <summary>The cell's column as a bound column, or Nothing.</summary>
        public GridViewBoundColumnBase DataColumn => Column as GridViewBoundColumnBase;

        public bool IsInEditMode { get => IsEditing; set => IsEditing = value; }

        public bool IsCurrent
        {
            get
            {
                var grid = this.ParentOfType<DataGrid>();
                if (grid == null) return false;
                var current = grid.CurrentCell;
                return current.IsValid && current.Column == Column && Equals(current.Item, DataContext);
            }
        }
    }
}
