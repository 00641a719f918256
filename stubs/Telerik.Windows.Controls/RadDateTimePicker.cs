// Stand-in for Telerik UI for WPF: RadDateTimePicker and RadTimePicker, a WPF DatePicker and a
// time text box side by side, with the members Aurora calls (SelectedValue, SelectedDate, SelectedTime,
// Culture, InputMode, SelectionChanged).
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public enum InputMode { DateTimePicker, DatePicker, TimePicker }

    public class RadDateTimePicker : ContentControl
    {
        public static readonly DependencyProperty SelectedValueProperty =
            DependencyProperty.Register("SelectedValue", typeof(DateTime?), typeof(RadDateTimePicker),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadDateTimePicker)d).OnSelectedValueChanged(e)));

        public static readonly DependencyProperty InputModeProperty =
            DependencyProperty.Register("InputMode", typeof(InputMode), typeof(RadDateTimePicker),
                new PropertyMetadata(InputMode.DateTimePicker, (d, e) => ((RadDateTimePicker)d).UpdateParts()));

        public static readonly RoutedEvent SelectionChangedEvent =
            EventManager.RegisterRoutedEvent("SelectionChanged", RoutingStrategy.Bubble, typeof(SelectionChangedEventHandler), typeof(RadDateTimePicker));

        readonly DatePicker datePart = new DatePicker();
        readonly TextBox timePart = new TextBox { MinWidth = 70 };
        bool updating;

        public RadDateTimePicker()
        {
            var panel = new DockPanel();
            DockPanel.SetDock(timePart, Dock.Right);
            panel.Children.Add(timePart);
            panel.Children.Add(datePart);
            Content = panel;
            datePart.SelectedDateChanged += (s, e) => FromParts();
            timePart.LostFocus += (s, e) => FromParts();
            Culture = (CultureInfo)CultureInfo.CurrentCulture.Clone();
            UpdateParts();
        }

        public DateTime? SelectedValue
        {
            get { return (DateTime?)GetValue(SelectedValueProperty); }
            set { SetValue(SelectedValueProperty, value); }
        }

        public DateTime? SelectedDate
        {
            get { return SelectedValue.HasValue ? SelectedValue.Value.Date : (DateTime?)null; }
            set { SelectedValue = value.HasValue ? value.Value.Date + (SelectedTime ?? TimeSpan.Zero) : (DateTime?)null; }
        }

        public TimeSpan? SelectedTime
        {
            get { return SelectedValue.HasValue ? SelectedValue.Value.TimeOfDay : (TimeSpan?)null; }
            set { SelectedValue = value.HasValue ? (SelectedDate ?? DateTime.Today) + value.Value : (DateTime?)null; }
        }

        public InputMode InputMode
        {
            get { return (InputMode)GetValue(InputModeProperty); }
            set { SetValue(InputModeProperty, value); }
        }

        public CultureInfo Culture { get; set; }

        /// <summary>The text of the value as shown (set from SelectedValue; callers parse it back).</summary>
        public static readonly DependencyProperty DateTimeTextProperty =
            DependencyProperty.Register("DateTimeText", typeof(string), typeof(RadDateTimePicker));

        public string DateTimeText
        {
            get { return (string)GetValue(DateTimeTextProperty); }
            set { SetValue(DateTimeTextProperty, value); }
        }

        /// <summary>The first and last dates that can be picked.</summary>
        public DateTime? DisplayDateStart
        {
            get { return datePart.DisplayDateStart; }
            set { datePart.DisplayDateStart = value; }
        }

        public DateTime? DisplayDateEnd
        {
            get { return datePart.DisplayDateEnd; }
            set { datePart.DisplayDateEnd = value; }
        }

        public event SelectionChangedEventHandler SelectionChanged
        {
            add { AddHandler(SelectionChangedEvent, value); }
            remove { RemoveHandler(SelectionChangedEvent, value); }
        }

        void OnSelectedValueChanged(DependencyPropertyChangedEventArgs e)
        {
            UpdateParts();
            RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent,
                e.OldValue == null ? new object[0] : new[] { e.OldValue },
                e.NewValue == null ? new object[0] : new[] { e.NewValue }));
        }

        void UpdateParts()
        {
            updating = true;
            datePart.Visibility = InputMode == InputMode.TimePicker ? Visibility.Collapsed : Visibility.Visible;
            timePart.Visibility = InputMode == InputMode.DatePicker ? Visibility.Collapsed : Visibility.Visible;
            datePart.SelectedDate = SelectedDate;
            timePart.Text = SelectedValue.HasValue ? SelectedValue.Value.ToString(Culture != null ? Culture.DateTimeFormat.ShortTimePattern : "t", Culture) : "";
            DateTimeText = SelectedValue.HasValue ? SelectedValue.Value.ToString(Culture) : "";
            updating = false;
        }

        void FromParts()
        {
            if (updating) return;
            DateTime time;
            TimeSpan? timeOfDay = DateTime.TryParse(timePart.Text, Culture, DateTimeStyles.NoCurrentDateDefault, out time) ? time.TimeOfDay : (TimeSpan?)null;
            if (InputMode == InputMode.TimePicker)
                SelectedValue = timeOfDay.HasValue ? (SelectedDate ?? DateTime.Today) + timeOfDay.Value : (DateTime?)null;
            else
                SelectedValue = datePart.SelectedDate.HasValue ? datePart.SelectedDate.Value.Date + (timeOfDay ?? TimeSpan.Zero) : (DateTime?)null;
        }
    }

    public class RadTimePicker : RadDateTimePicker
    {
        public RadTimePicker() { InputMode = InputMode.TimePicker; }
    }
}
