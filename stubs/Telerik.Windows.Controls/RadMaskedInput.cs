// Stand-in for Telerik UI for WPF: the masked inputs (RadMaskedTextInput, RadMaskedNumericInput,
// RadMaskedDateTimeInput) as text boxes with a typed Value, the Mask text and the ValueChanging event.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadMaskedInputValueChangingEventArgs : EventArgs
    {
        public RadMaskedInputValueChangingEventArgs(object oldValue, object newValue)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }

        public object OldValue { get; private set; }

        public object NewValue { get; private set; }

        public bool Handled { get; set; }
    }

    /// <summary>A text box whose text is parsed into Value when it changes, and shows Value when Value is set.</summary>
    public abstract class RadMaskedInputBase : TextBox
    {
        bool updating;

        protected RadMaskedInputBase()
        {
            TextChanged += (s, e) =>
            {
                if (updating) return;
                object parsed;
                if (TryParse(Text, out parsed)) SetValueFromText(parsed);
            };
        }

        public string Mask { get; set; }

        public string DisplayFormat { get; set; }

        public event EventHandler<RadMaskedInputValueChangingEventArgs> ValueChanging;

        protected abstract bool TryParse(string text, out object value);

        protected abstract DependencyProperty ValuePropertyKey { get; }

        void SetValueFromText(object parsed)
        {
            updating = true;
            try { SetCurrentValue(ValuePropertyKey, parsed); }
            finally { updating = false; }
        }

        protected static object CoerceValueChange(DependencyObject d, object baseValue)
        {
            var input = (RadMaskedInputBase)d;
            var handler = input.ValueChanging;
            if (handler == null) return baseValue;
            var args = new RadMaskedInputValueChangingEventArgs(input.GetValue(input.ValuePropertyKey), baseValue);
            handler(input, args);
            return args.Handled ? input.GetValue(input.ValuePropertyKey) : baseValue;
        }

        protected static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var input = (RadMaskedInputBase)d;
            if (input.updating) return;
            input.updating = true;
            try { input.Text = input.FormatValue(e.NewValue); }
            finally { input.updating = false; }
        }

        protected virtual string FormatValue(object value)
        {
            return value == null ? "" : Convert.ToString(value, CultureInfo.CurrentCulture);
        }
    }

    public class RadMaskedTextInput : RadMaskedInputBase
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(string), typeof(RadMaskedTextInput),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValueChange));

        public string Value
        {
            get { return (string)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        protected override DependencyProperty ValuePropertyKey { get { return ValueProperty; } }

        protected override bool TryParse(string text, out object value)
        {
            value = text;
            return true;
        }
    }

    public class RadMaskedNumericInput : RadMaskedInputBase
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double?), typeof(RadMaskedNumericInput),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValueChange));

        public double? Value
        {
            get { return (double?)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        protected override DependencyProperty ValuePropertyKey { get { return ValueProperty; } }

        protected override bool TryParse(string text, out object value)
        {
            double number;
            value = double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out number) ? number : (double?)null;
            return value != null || string.IsNullOrWhiteSpace(text);
        }
    }

    public class RadMaskedDateTimeInput : RadMaskedInputBase
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(DateTime?), typeof(RadMaskedDateTimeInput),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValueChange));

        public DateTime? Value
        {
            get { return (DateTime?)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        protected override DependencyProperty ValuePropertyKey { get { return ValueProperty; } }

        protected override bool TryParse(string text, out object value)
        {
            DateTime date;
            var format = Mask != null ? Mask : "g";
            value = DateTime.TryParseExact(text, format, CultureInfo.CurrentCulture, DateTimeStyles.None, out date) || DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out date) ? date : (DateTime?)null;
            return value != null || string.IsNullOrWhiteSpace(text);
        }

        protected override string FormatValue(object value)
        {
            return value == null ? "" : ((DateTime)value).ToString(Mask ?? "g", CultureInfo.CurrentCulture);
        }
    }
}

namespace Telerik.Windows.Controls.MaskedInput
{
    /// <summary>Telerik's namespace of the masked inputs' helper types (the inputs themselves are in Telerik.Windows.Controls).</summary>
    internal static class NamespaceHolder { }
}
