// Stand-in for Telerik.Windows.Controls.Navigation's RadPanelBar: a stack of expandable items.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    /// <summary>A vertical list of RadPanelBarItems.</summary>
    public class RadPanelBar : ItemsControl
    {
        protected override DependencyObject GetContainerForItemOverride() => new RadPanelBarItem();

        protected override bool IsItemItsOwnContainerOverride(object item) => item is RadPanelBarItem;
    }

    /// <summary>An item with a header that shows or hides its content (IsExpanded).</summary>
    public class RadPanelBarItem : Expander { }
}
