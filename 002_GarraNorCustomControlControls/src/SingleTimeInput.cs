using System;
using System.Windows;
using System.Windows.Controls;

namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// Text field of one time unit in TimeEditer. A value past MaxValue wraps round and raises
    /// OnCarry, so the editor can add one to the next unit.
    /// </summary>
    public class SingleTimeInput : TextBoxEx
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(int), typeof(SingleTimeInput),
                new FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged));

        public static readonly DependencyProperty MaxValueProperty =
            DependencyProperty.Register("MaxValue", typeof(int), typeof(SingleTimeInput), new PropertyMetadata(59));

        /// <summary>
        /// Raised when the value passes MaxValue and wraps round.
        /// </summary>
        public event Action OnCarry;

        /// <summary>
        /// Gets each new text first. A handler that returns true drops the change.
        /// </summary>
        public event Func<string, bool> BeforeTextChanged;

        public SingleTimeInput()
        {
            NumberOnly = true;
            Text = Value.ToString();
        }

        public int Value
        {
            get { return (int)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public int MaxValue
        {
            get { return (int)GetValue(MaxValueProperty); }
            set { SetValue(MaxValueProperty, value); }
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((SingleTimeInput)d).Text = e.NewValue.ToString();
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);

            if (Text == Value.ToString())
            {
                return;
            }

            int value;

            // A dropped change puts the last value back.
            if (!int.TryParse(Text, out value) || (BeforeTextChanged != null && BeforeTextChanged(Text)))
            {
                Text = Value.ToString();
                CaretIndex = Text.Length;
                return;
            }

            if (value > MaxValue)
            {
                // With MaxValue 59, 75 seconds become 15 and one minute is carried.
                Value = value % (MaxValue + 1);
                OnCarry?.Invoke();
            }
            else
            {
                Value = value;
            }
        }
    }
}
