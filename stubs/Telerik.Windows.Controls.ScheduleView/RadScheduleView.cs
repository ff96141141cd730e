// Stand-in for Telerik.Windows.Controls.ScheduleView's RadScheduleView: lists the appointments for selection and deletion (no time grid, no drag, resize or create).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls.ScheduleView;

namespace Telerik.Windows.Controls.ScheduleView
{
    public class CancelRoutedEventArgs : RoutedEventArgs
    {
        public CancelRoutedEventArgs(RoutedEvent routedEvent, object source) : base(routedEvent, source) { }
        public bool Cancel { get; set; }
    }

    /// <summary>A dialog the schedule view is about to show or close, with its view model.</summary>
    public class DialogEventArgs : CancelRoutedEventArgs
    {
        public DialogEventArgs(RoutedEvent routedEvent, object source, object dialogViewModel) : base(routedEvent, source) { DialogViewModel = dialogViewModel; }
        public object DialogViewModel { get; }
    }

    /// <summary>Raised before a dialog shows; with Cancel set, DefaultDialogResult stands for the user's answer.</summary>
    public class ShowDialogEventArgs : DialogEventArgs
    {
        public ShowDialogEventArgs(RoutedEvent routedEvent, object source, object dialogViewModel) : base(routedEvent, source, dialogViewModel) { }
        public bool? DefaultDialogResult { get; set; }
    }

    public class CloseDialogEventArgs : DialogEventArgs
    {
        public CloseDialogEventArgs(RoutedEvent routedEvent, object source, object dialogViewModel, bool? dialogResult) : base(routedEvent, source, dialogViewModel) { DialogResult = dialogResult; }
        public bool? DialogResult { get; }
    }

    public class AppointmentCreatedEventArgs : RoutedEventArgs
    {
        public AppointmentCreatedEventArgs(RoutedEvent routedEvent, object source, IAppointment createdAppointment) : base(routedEvent, source) { CreatedAppointment = createdAppointment; }
        public IAppointment CreatedAppointment { get; }
    }

    public class AppointmentDeletedEventArgs : RoutedEventArgs
    {
        public AppointmentDeletedEventArgs(RoutedEvent routedEvent, object source, IAppointment appointment) : base(routedEvent, source) { Appointment = appointment; }
        public IAppointment Appointment { get; }
    }

    public class AppointmentEditedEventArgs : RoutedEventArgs
    {
        public AppointmentEditedEventArgs(RoutedEvent routedEvent, object source, IAppointment appointment) : base(routedEvent, source) { Appointment = appointment; }
        public IAppointment Appointment { get; }
    }

    public class AppointmentEditingEventArgs : CancelRoutedEventArgs
    {
        public AppointmentEditingEventArgs(RoutedEvent routedEvent, object source, IAppointment appointment) : base(routedEvent, source) { Appointment = appointment; }
        public IAppointment Appointment { get; }
    }

    /// <summary>The delete confirmation: the appointments about to be deleted.</summary>
    public class ConfirmDialogViewModel
    {
        public ConfirmDialogViewModel(IEnumerable<IOccurrence> appointments) { Appointments = appointments.ToList(); }
        public IList<IOccurrence> Appointments { get; }
    }

    /// <summary>Editing one occurrence.</summary>
    public class AppointmentDialogViewModel
    {
        public AppointmentDialogViewModel(Occurrence occurrence) { Occurrence = occurrence; }
        public Occurrence Occurrence { get; }
    }

    /// <summary>Whether an edit applies to the series or to one occurrence.</summary>
    public class RecurrenceChoiceDialogViewModel
    {
        public bool IsSeriesModeSelected { get; set; }
    }

    /// <summary>What a drag or resize would do: the appointments, the target slots and source.</summary>
    public class DragDropState
    {
        public IOccurrence Appointment { get; set; }
        public IEnumerable<IOccurrence> DraggedAppointments { get; set; }
        public IList<Slot> DestinationSlots { get; set; }
        public IEnumerable DestinationAppointmentsSource { get; set; }
        public IEnumerable SourceAppointmentsSource { get; set; }
    }

    /// <summary>Applies drags and resizes to the appointments; override to check or change them.</summary>
    public class ScheduleViewDragDropBehavior
    {
        protected static IAppointment AppointmentOf(IOccurrence occurrence) => occurrence is Occurrence o ? o.Appointment : occurrence as IAppointment;

        /// <summary>Stretches the appointment over the destination slots.</summary>
        public virtual void Resize(DragDropState state)
        {
            var target = AppointmentOf(state.Appointment);
            if (target == null || state.DestinationSlots == null || state.DestinationSlots.Count == 0) return;
            target.Start = state.DestinationSlots.Min(s => s.Start);
            target.End = state.DestinationSlots.Max(s => s.End);
        }

        /// <summary>Moves each dragged appointment to the matching destination slot, keeping its length.</summary>
        public virtual void Drop(DragDropState state)
        {
            if (state.DraggedAppointments == null || state.DestinationSlots == null) return;
            var dragged = state.DraggedAppointments.ToList();
            for (int i = 0; i < dragged.Count && i < state.DestinationSlots.Count; i++)
            {
                var target = AppointmentOf(dragged[i]);
                if (target == null) continue;
                var length = target.End - target.Start;
                target.Start = state.DestinationSlots[i].Start;
                target.End = target.Start + length;
                if (!ReferenceEquals(state.SourceAppointmentsSource, state.DestinationAppointmentsSource))
                {
                    (state.SourceAppointmentsSource as IList)?.Remove(target);
                    (state.DestinationAppointmentsSource as IList)?.Add(target);
                }
            }
        }
    }

    /// <summary>
    /// The schedule view: a list of AppointmentsSource. Selection follows SelectedAppointment and
    /// SelectedAppointments; Delete asks ShowDialog with a ConfirmDialogViewModel, then DialogClosing,
    /// and on a yes removes the appointments from the source and raises AppointmentDeleted.
    /// </summary>
    public class ScheduleViewBase : ListBox
    {
        public static readonly DependencyProperty AppointmentsSourceProperty = DependencyProperty.Register(nameof(AppointmentsSource), typeof(IEnumerable), typeof(ScheduleViewBase), new PropertyMetadata(null, (d, e) => ((ScheduleViewBase)d).ItemsSource = (IEnumerable)e.NewValue));
        public static readonly DependencyProperty SelectedAppointmentProperty = DependencyProperty.Register(nameof(SelectedAppointment), typeof(object), typeof(ScheduleViewBase), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((ScheduleViewBase)d).SelectedItem = e.NewValue));
        public static readonly DependencyProperty SelectedSlotProperty = DependencyProperty.Register(nameof(SelectedSlot), typeof(Slot), typeof(ScheduleViewBase));
        public static readonly DependencyProperty CurrentDateProperty = DependencyProperty.Register(nameof(CurrentDate), typeof(DateTime), typeof(ScheduleViewBase), new PropertyMetadata(DateTime.Today));
        public static readonly DependencyProperty DragDropBehaviorProperty = DependencyProperty.Register(nameof(DragDropBehavior), typeof(ScheduleViewDragDropBehavior), typeof(ScheduleViewBase));

        /// <summary>
        /// In this stub, AppointmentCreated, AppointmentEdited and AppointmentEditing are
        /// registered but never raised, because it has no create or edit path. Telerik raises them
        /// when the user adds or edits an appointment. For the same reason, EditedOccurrence and
        /// IsAdding are never set here.
        /// </summary>
        public static readonly RoutedEvent AppointmentCreatedEvent = EventManager.RegisterRoutedEvent(nameof(AppointmentCreated), RoutingStrategy.Bubble, typeof(EventHandler<AppointmentCreatedEventArgs>), typeof(ScheduleViewBase));
        public static readonly RoutedEvent AppointmentDeletedEvent = EventManager.RegisterRoutedEvent(nameof(AppointmentDeleted), RoutingStrategy.Bubble, typeof(EventHandler<AppointmentDeletedEventArgs>), typeof(ScheduleViewBase));
        public static readonly RoutedEvent AppointmentEditedEvent = EventManager.RegisterRoutedEvent(nameof(AppointmentEdited), RoutingStrategy.Bubble, typeof(EventHandler<AppointmentEditedEventArgs>), typeof(ScheduleViewBase));
        public static readonly RoutedEvent AppointmentEditingEvent = EventManager.RegisterRoutedEvent(nameof(AppointmentEditing), RoutingStrategy.Bubble, typeof(EventHandler<AppointmentEditingEventArgs>), typeof(ScheduleViewBase));
        public static readonly RoutedEvent ShowDialogEvent = EventManager.RegisterRoutedEvent(nameof(ShowDialog), RoutingStrategy.Bubble, typeof(EventHandler<ShowDialogEventArgs>), typeof(ScheduleViewBase));
        public static readonly RoutedEvent DialogClosingEvent = EventManager.RegisterRoutedEvent(nameof(DialogClosing), RoutingStrategy.Bubble, typeof(EventHandler<CancelRoutedEventArgs>), typeof(ScheduleViewBase));

        private bool _syncing;

        public ScheduleViewBase()
        {
            SelectionMode = SelectionMode.Extended;
            ViewDefinitions = new ObservableCollection<ViewDefinitionBase>();
            SelectedAppointments = new ObservableCollection<IOccurrence>();
            SelectedAppointments.CollectionChanged += OnSelectedAppointmentsChanged;
            DisplayMemberPath = nameof(AppointmentBase.Subject);
        }

        public IEnumerable AppointmentsSource { get => (IEnumerable)GetValue(AppointmentsSourceProperty); set => SetValue(AppointmentsSourceProperty, value); }
        public object SelectedAppointment { get => GetValue(SelectedAppointmentProperty); set => SetValue(SelectedAppointmentProperty, value); }
        public ObservableCollection<IOccurrence> SelectedAppointments { get; }
        public Slot SelectedSlot { get => (Slot)GetValue(SelectedSlotProperty); set => SetValue(SelectedSlotProperty, value); }
        public DateTime CurrentDate { get => (DateTime)GetValue(CurrentDateProperty); set => SetValue(CurrentDateProperty, value); }
        /// <summary>
        /// This stub never calls DragDropBehavior, since it has no drag or resize. Telerik calls
        /// the behavior's Drop and Resize when the user drags or stretches an appointment.
        /// </summary>
        public ScheduleViewDragDropBehavior DragDropBehavior { get => (ScheduleViewDragDropBehavior)GetValue(DragDropBehaviorProperty); set => SetValue(DragDropBehaviorProperty, value); }
        public ObservableCollection<ViewDefinitionBase> ViewDefinitions { get; }

        /// <summary>The occurrence being edited, or Nothing.</summary>
        public IOccurrence EditedOccurrence { get; protected set; }

        /// <summary>True while a new appointment is being added.</summary>
        public bool IsAdding { get; protected set; }

        public event EventHandler<AppointmentCreatedEventArgs> AppointmentCreated { add => AddHandler(AppointmentCreatedEvent, value); remove => RemoveHandler(AppointmentCreatedEvent, value); }
        public event EventHandler<AppointmentDeletedEventArgs> AppointmentDeleted { add => AddHandler(AppointmentDeletedEvent, value); remove => RemoveHandler(AppointmentDeletedEvent, value); }
        public event EventHandler<AppointmentEditedEventArgs> AppointmentEdited { add => AddHandler(AppointmentEditedEvent, value); remove => RemoveHandler(AppointmentEditedEvent, value); }
        public event EventHandler<AppointmentEditingEventArgs> AppointmentEditing { add => AddHandler(AppointmentEditingEvent, value); remove => RemoveHandler(AppointmentEditingEvent, value); }
        public event EventHandler<ShowDialogEventArgs> ShowDialog { add => AddHandler(ShowDialogEvent, value); remove => RemoveHandler(ShowDialogEvent, value); }
        public event EventHandler<CancelRoutedEventArgs> DialogClosing { add => AddHandler(DialogClosingEvent, value); remove => RemoveHandler(DialogClosingEvent, value); }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            if (_syncing) return;
            _syncing = true;
            try
            {
                foreach (var removed in e.RemovedItems.OfType<IOccurrence>()) SelectedAppointments.Remove(removed);
                foreach (var added in e.AddedItems.OfType<IOccurrence>()) if (!SelectedAppointments.Contains(added)) SelectedAppointments.Add(added);
                SelectedAppointment = SelectedItem;
            }
            finally { _syncing = false; }
        }

        private void OnSelectedAppointmentsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (_syncing) return;
            _syncing = true;
            try
            {
                SelectedItems.Clear();
                foreach (var a in SelectedAppointments) if (Items.Contains(a)) SelectedItems.Add(a);
                SelectedAppointment = SelectedItem;
            }
            finally { _syncing = false; }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled || e.Key != Key.Delete || SelectedAppointments.Count == 0) return;
            e.Handled = true;
            DeleteSelected();
        }

        /// <summary>Asks (ShowDialog, DialogClosing) and deletes the selected appointments on a yes.</summary>
        protected void DeleteSelected()
        {
            var model = new ConfirmDialogViewModel(SelectedAppointments);
            var show = new ShowDialogEventArgs(ShowDialogEvent, this, model);
            RaiseEvent(show);
            // No dialog is ever shown in this stub: if no ShowDialog handler sets Cancel, the
            // answer counts as yes. Telerik instead shows a confirmation dialog and takes the
            // user's answer. For example, with Cancel false the answer is true, DialogClosing is
            // raised with DialogResult true, and the appointments are deleted unless a handler
            // cancels the closing. With Cancel true and DefaultDialogResult left null, the answer
            // is null, DialogClosing is not raised, and nothing is deleted.
            bool? answer = show.Cancel ? show.DefaultDialogResult : true;
            if (!show.Cancel)
            {
                var closing = new CloseDialogEventArgs(DialogClosingEvent, this, model, answer);
                RaiseEvent(closing);
                if (closing.Cancel) return;
            }
            if (answer != true) return;
            foreach (var occurrence in model.Appointments)
            {
                // For an occurrence of a recurring series, this stub deletes the whole master
                // appointment without asking. Telerik first asks whether to delete the series or
                // only that occurrence.
                var appointment = occurrence is Occurrence o ? o.Appointment : occurrence as IAppointment;
                if (appointment == null) continue;
                if (AppointmentsSource is IList list && list.Contains(appointment)) list.Remove(appointment);
                RaiseEvent(new AppointmentDeletedEventArgs(AppointmentDeletedEvent, this, appointment));
            }
            SelectedAppointments.Clear();
        }
    }
}

namespace Telerik.Windows.Controls
{
    /// <summary>How the schedule view shows time; the stand-in lists appointments whatever the view.</summary>
    public abstract class ViewDefinitionBase : DependencyObject
    {
        public string Title { get; set; }
    }

    public class DayViewDefinition : ViewDefinitionBase { }

    public class WeekViewDefinition : ViewDefinitionBase { }

    public class RadScheduleView : ScheduleViewBase { }
}
