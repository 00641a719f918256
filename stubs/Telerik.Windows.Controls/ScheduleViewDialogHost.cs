// Stand-in for Telerik UI for WPF: the ScheduleView dialog host contract (a factory creates a host
// that shows a dialog and raises Closed), SchedulerDialog and WindowClosedEventArgs, with the
// members Aurora's SchedulerWindowFactory implements and calls.
using System;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls.ScheduleView
{
    public enum DialogType
    {
        AppointmentDialog,
        ConfirmationDialog
    }

    public interface IScheduleViewDialogHost
    {
        void Close();

        event EventHandler<WindowClosedEventArgs> Closed;

        object Content { get; set; }

        object DataContext { get; set; }

        ScheduleViewBase ScheduleView { get; set; }

        void Show(bool isModal);

        Style Style { get; set; }
    }

    public interface IScheduleViewDialogHostFactory
    {
        IScheduleViewDialogHost CreateNew(ScheduleViewBase scheduleView, DialogType dialogType);
    }
}

namespace Telerik.Windows.Controls
{
    /// <summary>What a closed dialog window reports.</summary>
    public class WindowClosedEventArgs : EventArgs { }

    /// <summary>The content control a ScheduleView dialog is shown in.</summary>
    public class SchedulerDialog : HeaderedContentControl { }
}
