// Stand-in for Telerik.Windows.Data's sort, filter and group descriptors (written from the callers in 001).
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;

namespace Telerik.Windows.Data
{
    /// <summary>Comparison a FilterDescriptor applies between a member's value and its Value.</summary>
    public enum FilterOperator
    {
        IsLessThan,
        IsLessThanOrEqualTo,
        IsEqualTo,
        IsNotEqualTo,
        IsGreaterThanOrEqualTo,
        IsGreaterThan,
        StartsWith,
        EndsWith,
        Contains,
        DoesNotContain,
        IsContainedIn,
        IsNotContainedIn,
        IsNull,
        IsNotNull,
        IsEmpty,
        IsNotEmpty
    }

    /// <summary>How a composite filter joins its parts.</summary>
    public enum FilterCompositionLogicalOperator
    {
        And,
        Or
    }

    /// <summary>Anything that can accept or reject an item.</summary>
    public interface IFilterDescriptor : INotifyPropertyChanged
    {
        /// <summary>
        /// In this stub a filter tests each item directly through SatisfiesFilter, unlike Telerik's
        /// IFilterDescriptor, which builds a LINQ expression through CreateFilterExpression.
        /// </summary>
        bool SatisfiesFilter(object item);
    }

    /// <summary>Base of the descriptors: raises PropertyChanged so views re-apply them.</summary>
    public abstract class DescriptorBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

        protected void Set<T>(ref T field, T value, string name)
        {
            if (Equals(field, value)) return;
            field = value;
            OnPropertyChanged(name);
        }
    }

    /// <summary>Compares the value at Member (a dotted property path) with Value.</summary>
    public class FilterDescriptor : DescriptorBase, IFilterDescriptor
    {
        private string _member;
        private FilterOperator _operator = FilterOperator.IsEqualTo;
        private object _value;
        private bool _isCaseSensitive;

        public FilterDescriptor() { }

        public FilterDescriptor(string member, FilterOperator filterOperator, object filterValue)
        {
            Member = member;
            Operator = filterOperator;
            Value = filterValue;
        }

        public string Member { get => _member; set => Set(ref _member, value, nameof(Member)); }
        public FilterOperator Operator { get => _operator; set => Set(ref _operator, value, nameof(Operator)); }
        public object Value { get => _value; set => Set(ref _value, value, nameof(Value)); }
        public bool IsCaseSensitive { get => _isCaseSensitive; set => Set(ref _isCaseSensitive, value, nameof(IsCaseSensitive)); }

        public bool SatisfiesFilter(object item)
        {
            object actual = MemberPath.GetValue(item, Member);
            object wanted = Value;
            switch (Operator)
            {
                case FilterOperator.IsNull: return actual == null;
                case FilterOperator.IsNotNull: return actual != null;
                case FilterOperator.IsEmpty: return actual is string s0 && s0.Length == 0;
                case FilterOperator.IsNotEmpty: return !(actual is string s1 && s1.Length == 0);
            }
            switch (Operator)
            {
                case FilterOperator.StartsWith:
                case FilterOperator.EndsWith:
                case FilterOperator.Contains:
                case FilterOperator.DoesNotContain:
                case FilterOperator.IsContainedIn:
                case FilterOperator.IsNotContainedIn:
                    {
                        string a = Convert.ToString(actual, CultureInfo.CurrentCulture) ?? "";
                        string w = Convert.ToString(wanted, CultureInfo.CurrentCulture) ?? "";
                        var cmp = IsCaseSensitive ? StringComparison.CurrentCulture : StringComparison.CurrentCultureIgnoreCase;
                        switch (Operator)
                        {
                            case FilterOperator.StartsWith: return a.StartsWith(w, cmp);
                            case FilterOperator.EndsWith: return a.EndsWith(w, cmp);
                            case FilterOperator.Contains: return a.IndexOf(w, cmp) >= 0;
                            case FilterOperator.DoesNotContain: return a.IndexOf(w, cmp) < 0;
                            case FilterOperator.IsContainedIn: return w.IndexOf(a, cmp) >= 0;
                            default: return w.IndexOf(a, cmp) < 0;
                        }
                    }
            }
            int c = MemberPath.Compare(actual, wanted, IsCaseSensitive);
            switch (Operator)
            {
                case FilterOperator.IsEqualTo: return c == 0;
                case FilterOperator.IsNotEqualTo: return c != 0;
                case FilterOperator.IsLessThan: return c < 0;
                case FilterOperator.IsLessThanOrEqualTo: return c <= 0;
                case FilterOperator.IsGreaterThan: return c > 0;
                default: return c >= 0;
            }
        }
    }

    /// <summary>Joins several filters with And or Or.</summary>
    public class CompositeFilterDescriptor : DescriptorBase, IFilterDescriptor
    {
        public CompositeFilterDescriptor()
        {
            FilterDescriptors = new FilterDescriptorCollection();
            FilterDescriptors.ItemChanged += (s, e) => OnPropertyChanged(nameof(FilterDescriptors));
        }

        private FilterCompositionLogicalOperator _logicalOperator;

        public FilterCompositionLogicalOperator LogicalOperator { get => _logicalOperator; set => Set(ref _logicalOperator, value, nameof(LogicalOperator)); }

        public FilterDescriptorCollection FilterDescriptors { get; }

        public bool SatisfiesFilter(object item) => FilterDescriptors.SatisfiesFilter(item, LogicalOperator);
    }

    /// <summary>Sorts by the value at Member (PropertyName is the same path under another name).</summary>
    public class SortDescriptor : DescriptorBase
    {
        private string _member;
        private ListSortDirection _sortDirection;

        public string Member { get => _member; set => Set(ref _member, value, nameof(Member)); }
        public string PropertyName { get => Member; set => Member = value; }
        public ListSortDirection SortDirection { get => _sortDirection; set => Set(ref _sortDirection, value, nameof(SortDirection)); }
    }

    /// <summary>Base of the group descriptors: groups by the value at Member.</summary>
    public abstract class GroupDescriptorBase : DescriptorBase
    {
        private string _member;
        private ListSortDirection? _sortDirection;

        public string Member { get => _member; set => Set(ref _member, value, nameof(Member)); }
        public ListSortDirection? SortDirection { get => _sortDirection; set => Set(ref _sortDirection, value, nameof(SortDirection)); }
    }

    public class GroupDescriptor : GroupDescriptorBase { }

    public class PropertyGroupDescriptor : GroupDescriptorBase { }

    /// <summary>Observable list of descriptors that also reports changes of the descriptors it holds.</summary>
    public class DescriptorCollection<T> : ObservableCollection<T> where T : class, INotifyPropertyChanged
    {
        public event EventHandler ItemChanged;

        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            item.PropertyChanged += OnItemPropertyChanged;
        }

        protected override void SetItem(int index, T item)
        {
            this[index].PropertyChanged -= OnItemPropertyChanged;
            base.SetItem(index, item);
            item.PropertyChanged += OnItemPropertyChanged;
        }

        protected override void RemoveItem(int index)
        {
            this[index].PropertyChanged -= OnItemPropertyChanged;
            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            foreach (var d in this) d.PropertyChanged -= OnItemPropertyChanged;
            base.ClearItems();
        }

        protected override void OnCollectionChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            base.OnCollectionChanged(e);
            ItemChanged?.Invoke(this, EventArgs.Empty);
        }

        private void OnItemPropertyChanged(object sender, PropertyChangedEventArgs e) => ItemChanged?.Invoke(this, EventArgs.Empty);
    }

    public class FilterDescriptorCollection : DescriptorCollection<IFilterDescriptor>
    {
        /// <summary>True when the item passes every filter (And) or any filter (Or); an empty list passes all.</summary>
        public bool SatisfiesFilter(object item, FilterCompositionLogicalOperator logicalOperator = FilterCompositionLogicalOperator.And)
        {
            if (Count == 0) return true;
            foreach (var f in this)
            {
                bool ok = f.SatisfiesFilter(item);
                if (logicalOperator == FilterCompositionLogicalOperator.And && !ok) return false;
                if (logicalOperator == FilterCompositionLogicalOperator.Or && ok) return true;
            }
            return logicalOperator == FilterCompositionLogicalOperator.And;
        }
    }

    public class SortDescriptorCollection : DescriptorCollection<SortDescriptor> { }

    public class GroupDescriptorCollection : DescriptorCollection<GroupDescriptorBase> { }

    /// <summary>Reads dotted property paths ("Floor.Parent.ID") and compares the values found.</summary>
    public static class MemberPath
    {
        public static object GetValue(object item, string path)
        {
            if (string.IsNullOrEmpty(path)) return item;
            object current = item;
            foreach (var part in path.Split('.'))
            {
                if (current == null) return null;
                var prop = TypeDescriptor.GetProperties(current).Find(part, false);
                if (prop == null) return null;
                current = prop.GetValue(current);
            }
            return current;
        }

        public static int Compare(object a, object b, bool caseSensitive = true)
        {
            if (a == null && b == null) return 0;
            if (a == null) return -1;
            if (b == null) return 1;
            if (a is string sa && b is string sb)
                return string.Compare(sa, sb, caseSensitive ? StringComparison.CurrentCulture : StringComparison.CurrentCultureIgnoreCase);
            if (a.GetType() != b.GetType())
            {
                try
                {
                    if (a is Enum) b = b is string bs ? Enum.Parse(a.GetType(), bs) : Enum.ToObject(a.GetType(), b);
                    else if (a is Guid && b is string gs) b = Guid.Parse(gs);
                    else if (a is IConvertible && b is IConvertible) b = Convert.ChangeType(b, a.GetType(), CultureInfo.CurrentCulture);
                }
                catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is ArgumentException || ex is OverflowException)
                {
                    return string.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCulture);
                }
            }
            if (a is IComparable ca && a.GetType() == b.GetType()) return ca.CompareTo(b);
            return Equals(a, b) ? 0 : string.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCulture);
        }
    }
}
