// Stand-in for Telerik.Windows.Controls.Data's RadDataFilter: filters Source by its FilterDescriptors into FilteredSource (no editor UI).
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Holds a Source and FilterDescriptors; FilteredSource is a view of Source that shows only the
    /// items passing every descriptor and follows changes to the descriptors.
    /// </summary>
    public class RadDataFilter : Control
    {
        public static readonly DependencyProperty SourceProperty = DependencyProperty.Register(nameof(Source), typeof(IEnumerable), typeof(RadDataFilter), new PropertyMetadata(null, OnSourceChanged));
        public static readonly DependencyProperty FilteredSourceProperty = DependencyProperty.Register(nameof(FilteredSource), typeof(QueryableCollectionView), typeof(RadDataFilter));

        public RadDataFilter()
        {
            FilterDescriptors = new FilterDescriptorCollection();
            FilterDescriptors.ItemChanged += (s, e) => SyncDescriptors();
        }

        public IEnumerable Source { get => (IEnumerable)GetValue(SourceProperty); set => SetValue(SourceProperty, value); }
        public QueryableCollectionView FilteredSource { get => (QueryableCollectionView)GetValue(FilteredSourceProperty); private set => SetValue(FilteredSourceProperty, value); }
        public FilterDescriptorCollection FilterDescriptors { get; }

        private static void OnSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var filter = (RadDataFilter)d;
            filter.FilteredSource?.Dispose();
            filter.FilteredSource = e.NewValue == null ? null : new QueryableCollectionView((IEnumerable)e.NewValue);
            filter.SyncDescriptors();
        }

        private void SyncDescriptors()
        {
            var view = FilteredSource;
            if (view == null) return;
            view.FilterDescriptors.Clear();
            foreach (var f in FilterDescriptors) view.FilterDescriptors.Add(f);
        }
    }
}
