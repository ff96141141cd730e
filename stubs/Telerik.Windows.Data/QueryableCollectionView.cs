// Stand-in for Telerik.Windows.Data's QueryableCollectionView: a collection view that sorts, filters and groups by descriptors.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;

namespace Telerik.Windows.Data
{
    /// <summary>
    /// A ListCollectionView over the source (a list is used as it is and follows its changes; any
    /// other sequence is read once) whose sorting, filtering and grouping follow its descriptors.
    /// </summary>
    public class QueryableCollectionView : ListCollectionView, IDisposable
    {
        private bool _disposed;

        public QueryableCollectionView(IEnumerable source) : base(AsList(source))
        {
            SortDescriptors = new SortDescriptorCollection();
            FilterDescriptors = new FilterDescriptorCollection();
            GroupDescriptors = new GroupDescriptorCollection();
            SortDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
            FilterDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
            GroupDescriptors.ItemChanged += (s, e) => ApplyDescriptors();
        }

        public SortDescriptorCollection SortDescriptors { get; }
        public FilterDescriptorCollection FilterDescriptors { get; }
        public GroupDescriptorCollection GroupDescriptors { get; }

        private static IList AsList(IEnumerable source)
        {
            if (source is IList list) return list;
            return source == null ? new List<object>() : source.Cast<object>().ToList();
        }

        private void ApplyDescriptors()
        {
            if (_disposed) return;
            DescriptorViewAdapter.Apply(this, FilterDescriptors, SortDescriptors, GroupDescriptors);
        }

        /// <summary>Stops following the source collection.</summary>
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            DetachFromSourceCollection();
        }
    }

    /// <summary>Puts descriptors onto any WPF collection view (used by the grid for its Items too).</summary>
    public static class DescriptorViewAdapter
    {
        public static void Apply(ICollectionView view, FilterDescriptorCollection filters, SortDescriptorCollection sorts, GroupDescriptorCollection groups)
        {
            using (view.DeferRefresh())
            {
                if (view.CanFilter)
                    view.Filter = filters == null || filters.Count == 0 ? null : new Predicate<object>(item => filters.SatisfiesFilter(item));
                if (view.CanSort)
                {
                    view.SortDescriptions.Clear();
                    if (groups != null)
                        foreach (var g in groups.Where(g => !string.IsNullOrEmpty(g.Member)))
                            view.SortDescriptions.Add(new SortDescription(g.Member, g.SortDirection ?? ListSortDirection.Ascending));
                    if (sorts != null)
                        foreach (var s in sorts.Where(s => !string.IsNullOrEmpty(s.Member)))
                            view.SortDescriptions.Add(new SortDescription(s.Member, s.SortDirection));
                }
                if (view.CanGroup && groups != null)
                {
                    view.GroupDescriptions.Clear();
                    foreach (var g in groups.Where(g => !string.IsNullOrEmpty(g.Member)))
                        view.GroupDescriptions.Add(new PropertyGroupDescription(g.Member));
                }
            }
        }
    }
}
