// Stand-in for Telerik UI for WPF: RadScheduleView and its appointment model, with the members Aurora's
// time-zone calendar calls. The view lists the appointments of AppointmentsSource (selection sets
// SelectedAppointment/SelectedAppointments); Delete asks the host through ShowDialog with a
// ConfirmDialogViewModel and raises AppointmentDeleted, as the real control does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Telerik.Windows.Controls.ScheduleView;

namespace Telerik.Windows.Controls.ScheduleView
{
    public interface IDateSpan
    {
        DateTime Start { get; }
        DateTime End { get; }
    }

    public class DateSpan : IDateSpan
    {
        public DateSpan() { }

        public DateSpan(DateTime start, DateTime end)
        {
            Start = start;
            End = end;
        }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }
    }

    public class Slot : DateSpan
    {
        public Slot() { }

        public Slot(DateTime start, DateTime end) : base(start, end) { }
    }

    public interface IOccurrence : IDateSpan { }

    public interface IAppointment : IOccurrence
    {
        string Subject { get; set; }

        RecurrenceRule RecurrenceRule { get; set; }
    }

    public enum RecurrenceFrequency { None, Minutely, Hourly, Daily, Weekly, Monthly, Yearly }

    public class RecurrencePattern
    {
        public RecurrenceFrequency Frequency { get; set; }

        public int Interval { get; set; } = 1;
    }

    public class RecurrenceRule
    {
        public RecurrenceRule() : this(new RecurrencePattern()) { }

        public RecurrenceRule(RecurrencePattern pattern) { Pattern = pattern; }

        public RecurrencePattern Pattern { get; set; }
    }

    /// <summary>An appointment: Start, End, Subject and RecurrenceRule, with change notification.</summary>
    public class Appointment : IAppointment, INotifyPropertyChanged
    {
        DateTime start;
        DateTime end;
        string subject;
        RecurrenceRule recurrenceRule;

        public DateTime Start
        {
            get { return start; }
            set { if (start != value) { start = value; OnPropertyChanged("Start"); } }
        }

        public DateTime End
        {
            get { return end; }
            set { if (end != value) { end = value; OnPropertyChanged("End"); } }
        }

        public string Subject
        {
            get { return subject; }
            set { if (subject != value) { subject = value; OnPropertyChanged("Subject"); } }
        }

        public RecurrenceRule RecurrenceRule
        {
            get { return recurrenceRule; }
            set { recurrenceRule = value; OnPropertyChanged("RecurrenceRule"); }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }

        public virtual IAppointment Copy()
        {
            var copy = new Appointment();
            copy.CopyFrom(this);
            return copy;
        }

        public virtual void CopyFrom(IAppointment other)
        {
            if (other == null) return;
            Start = other.Start;
            End = other.End;
            Subject = other.Subject;
            RecurrenceRule = other.RecurrenceRule;
        }

        public override string ToString()
        {
            return Subject ?? base.ToString();
        }
    }

    /// <summary>One occurrence of a (recurring) appointment.</summary>
    public class Occurrence : IOccurrence
    {
        public Occurrence() { }

        public Occurrence(IAppointment appointment)
        {
            Appointment = appointment;
            if (appointment != null) { Start = appointment.Start; End = appointment.End; }
        }

        public IAppointment Appointment { get; set; }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }
    }
}

namespace Telerik.Windows.Controls
{
    public class ViewDefinitionBase : DependencyObject { }

    public class DayViewDefinition : ViewDefinitionBase { }

    public class WeekViewDefinition : ViewDefinitionBase { }

    public class AppointmentCreatedEventArgs : RoutedEventArgs
    {
        public AppointmentCreatedEventArgs(IAppointment createdAppointment) { CreatedAppointment = createdAppointment; }

        public IAppointment CreatedAppointment { get; private set; }
    }

    public class AppointmentDeletedEventArgs : RoutedEventArgs
    {
        public AppointmentDeletedEventArgs(IAppointment appointment) { Appointment = appointment; }

        public IAppointment Appointment { get; private set; }
    }

    public class AppointmentEditedEventArgs : RoutedEventArgs
    {
        public AppointmentEditedEventArgs(IAppointment appointment) { Appointment = appointment; }

        public IAppointment Appointment { get; private set; }
    }

    public class AppointmentEditingEventArgs : RoutedEventArgs
    {
        public AppointmentEditingEventArgs(IAppointment appointment) { Appointment = appointment; }

        public IAppointment Appointment { get; private set; }

        public bool Cancel { get; set; }
    }

    public class ShowDialogEventArgs : RoutedEventArgs
    {
        public ShowDialogEventArgs(object dialogViewModel) { DialogViewModel = dialogViewModel; }

        public object DialogViewModel { get; private set; }

        public bool Cancel { get; set; }

        public bool? DefaultDialogResult { get; set; }
    }

    public class CancelRoutedEventArgs : RoutedEventArgs
    {
        public bool Cancel { get; set; }
    }

    public class DialogEventArgs : CancelRoutedEventArgs
    {
        public object DialogViewModel { get; set; }
    }

    public class CloseDialogEventArgs : DialogEventArgs
    {
        public bool? DialogResult { get; set; }
    }

    public class AppointmentDialogViewModel
    {
        public AppointmentDialogViewModel(Occurrence occurrence) { Occurrence = occurrence; }

        public Occurrence Occurrence { get; private set; }
    }

    public class ConfirmDialogViewModel
    {
        public ConfirmDialogViewModel(IEnumerable<object> appointments) { Appointments = appointments.ToList(); }

        public IList<object> Appointments { get; private set; }
    }

    public class RecurrenceChoiceDialogViewModel
    {
        public bool IsSeriesModeSelected { get; set; }
    }

    /// <summary>What a drag or resize in the view hands to its ScheduleViewDragDropBehavior.</summary>
    public class DragDropState
    {
        public IOccurrence Appointment { get; set; }

        public IList<IOccurrence> DraggedAppointments { get; set; } = new List<IOccurrence>();

        public IList<Slot> DestinationSlots { get; set; } = new List<Slot>();

        public IEnumerable DestinationAppointmentsSource { get; set; }
    }

    public class ScheduleViewDragDropBehavior
    {
        public virtual void Drop(DragDropState state) { }

        public virtual void Resize(DragDropState state) { }
    }

    public class ScheduleViewBase : Control
    {
        public static readonly DependencyProperty AppointmentsSourceProperty =
            DependencyProperty.Register("AppointmentsSource", typeof(IEnumerable), typeof(ScheduleViewBase),
                new PropertyMetadata(null, (d, e) => ((ScheduleViewBase)d).list.ItemsSource = (IEnumerable)e.NewValue));

        readonly ListBox list = new ListBox { SelectionMode = SelectionMode.Extended };
        readonly ObservableCollection<ViewDefinitionBase> viewDefinitions = new ObservableCollection<ViewDefinitionBase>();

        public ScheduleViewBase()
        {
            Template = null;
            AddVisualChild(list);
            list.SelectionChanged += (s, e) => SelectedAppointment = list.SelectedItem as IOccurrence;
        }

        public IEnumerable AppointmentsSource
        {
            get { return (IEnumerable)GetValue(AppointmentsSourceProperty); }
            set { SetValue(AppointmentsSourceProperty, value); }
        }

        public ObservableCollection<ViewDefinitionBase> ViewDefinitions { get { return viewDefinitions; } }

        public ScheduleViewDragDropBehavior DragDropBehavior { get; set; }

        public IOccurrence SelectedAppointment { get; set; }

        public IList<object> SelectedAppointments { get { return list.SelectedItems.Cast<object>().ToList(); } }

        public Occurrence EditedOccurrence { get; protected set; }

        public Slot SelectedSlot { get; set; }

        public DateTime CurrentDate { get; set; } = DateTime.Today;

        public bool IsAdding { get; protected set; }

        public event EventHandler<AppointmentCreatedEventArgs> AppointmentCreated;
        public event EventHandler<AppointmentDeletedEventArgs> AppointmentDeleted;
        public event EventHandler<AppointmentEditedEventArgs> AppointmentEdited;
        public event EventHandler<AppointmentEditingEventArgs> AppointmentEditing;
        public event EventHandler<ShowDialogEventArgs> ShowDialog;
        public event EventHandler<CancelRoutedEventArgs> DialogClosing;

        protected override int VisualChildrenCount { get { return 1; } }

        protected override Visual GetVisualChild(int index) { return list; }

        protected override Size MeasureOverride(Size constraint)
        {
            list.Measure(constraint);
            return list.DesiredSize;
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            list.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled || e.Key != Key.Delete || list.SelectedItems.Count == 0) return;
            var selected = list.SelectedItems.Cast<object>().ToList();
            var args = new ShowDialogEventArgs(new ConfirmDialogViewModel(selected)) { DefaultDialogResult = true };
            var showDialog = ShowDialog;
            if (showDialog != null) showDialog(this, args);
            if (args.Cancel || args.DefaultDialogResult != true) return;
            var deleted = AppointmentDeleted;
            foreach (var item in selected.OfType<IAppointment>())
            {
                var source = AppointmentsSource as IList;
                if (source != null && !source.IsReadOnly) source.Remove(item);
                if (deleted != null) deleted(this, new AppointmentDeletedEventArgs(item));
            }
            e.Handled = true;
        }
    }

    public class RadScheduleView : ScheduleViewBase { }
}
