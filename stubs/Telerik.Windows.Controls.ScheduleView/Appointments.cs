// Stand-in for Telerik.Windows.Controls.ScheduleView's appointment model (IOccurrence, IAppointment, AppointmentBase, Appointment, Occurrence, Slot).
using System;
using System.ComponentModel;

namespace Telerik.Windows.Controls.ScheduleView
{
    /// <summary>Something with a start and an end in the schedule.</summary>
    public interface IOccurrence
    {
        DateTime Start { get; set; }
        DateTime End { get; set; }
    }

    /// <summary>An appointment that can be copied and edited.</summary>
    public interface IAppointment : IOccurrence, INotifyPropertyChanged, IEditableObject
    {
        string Subject { get; set; }
        IAppointment Copy();
        void CopyFrom(IAppointment other);
    }

    /// <summary>Start, End, Subject and IsAllDayEvent with change notification.</summary>
    public abstract class AppointmentBase : IAppointment
    {
        private DateTime _start;
        private DateTime _end;
        private string _subject;
        private bool _isAllDayEvent;

        public event PropertyChangedEventHandler PropertyChanged;

        public virtual DateTime Start
        {
            get => _start;
            set { if (_start != value) { _start = value; OnPropertyChanged(nameof(Start)); } }
        }

        public virtual DateTime End
        {
            get => _end;
            set { if (_end != value) { _end = value; OnPropertyChanged(nameof(End)); } }
        }

        public virtual string Subject
        {
            get => _subject;
            set { if (_subject != value) { _subject = value; OnPropertyChanged(nameof(Subject)); } }
        }

        public virtual bool IsAllDayEvent
        {
            get => _isAllDayEvent;
            set { if (_isAllDayEvent != value) { _isAllDayEvent = value; OnPropertyChanged(nameof(IsAllDayEvent)); } }
        }

        protected virtual void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        public abstract IAppointment Copy();

        public virtual void CopyFrom(IAppointment other)
        {
            Start = other.Start;
            End = other.End;
            Subject = other.Subject;
            if (other is AppointmentBase b) IsAllDayEvent = b.IsAllDayEvent;
        }

        private AppointmentBase _backup;

        public virtual void BeginEdit() => _backup = (AppointmentBase)Copy();

        public virtual void CancelEdit()
        {
            if (_backup != null) CopyFrom(_backup);
            _backup = null;
        }

        public virtual void EndEdit() => _backup = null;
    }

    /// <summary>A plain appointment with a body text.</summary>
    public class Appointment : AppointmentBase
    {
        /// <summary>
        /// Here an appointment holds only times, subject, the all-day flag and body. The
        /// ScheduleView's Appointment also carries recurrence rules, resources and a time zone.
        /// </summary>
        private string _body;

        public string Body
        {
            get => _body;
            set { if (_body != value) { _body = value; OnPropertyChanged(nameof(Body)); } }
        }

        public override IAppointment Copy()
        {
            var copy = new Appointment();
            copy.CopyFrom(this);
            return copy;
        }

        public override void CopyFrom(IAppointment other)
        {
            base.CopyFrom(other);
            if (other is Appointment a) Body = a.Body;
        }
    }

    /// <summary>One showing of an appointment in the visible range.</summary>
    public class Occurrence : IOccurrence
    {
        public Occurrence(IAppointment appointment, DateTime start, DateTime end)
        {
            Appointment = appointment;
            Start = start;
            End = end;
        }

        public IAppointment Appointment { get; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
    }

    /// <summary>A stretch of time in the schedule.</summary>
    public class Slot
    {
        public Slot(DateTime start, DateTime end)
        {
            Start = start;
            End = end;
        }

        public DateTime Start { get; set; }
        public DateTime End { get; set; }
    }
}
