/*
 * Edits a time as minute, second and millisecond fields held in three SingleTimeInput template
 * parts. OnApplyTemplate wires each part's carry event: a millisecond carry adds one to Second, a
 * second carry adds one to Minute, and a minute carry does nothing. It also wires each part's
 * BeforeTextChanged check. Each check combines the proposed field value with the other two current
 * properties into a total in milliseconds. It returns true when that total falls outside
 * MinMilliseconds+PreDistance to MaxMilliseconds-NextDistance, or when the text is not an integer.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// These attributes give design tools the part names and types that OnApplyTemplate looks up
    /// with the same constants.
    /// </summary>
    [TemplatePart(Name = Part_Minute, Type = typeof(SingleTimeInput))]
    [TemplatePart(Name = Part_Second, Type = typeof(SingleTimeInput))]
    [TemplatePart(Name = Part_MilliSecond, Type = typeof(SingleTimeInput))]
    public class TimeEditer : TextBoxEx
    {
        #region 依赖属性
        public static readonly DependencyProperty SecondProperty;
        public static readonly DependencyProperty MinuteProperty;
        public static readonly DependencyProperty MilliSecondProperty;

        /// <summary>
        /// 最大毫秒数
        /// </summary>
        public static readonly DependencyProperty MaxMillisecondsProperty;

        /// <summary>
        /// 最小毫秒数
        /// </summary>
        public static readonly DependencyProperty MinMillisecondsProperty;

        /// <summary>
        /// 和前面的字幕的距离
        /// </summary>
        public static readonly DependencyProperty PreDistanceProperty;

        /// <summary>
        /// 和后面的字幕的距离
        /// </summary>
        public static readonly DependencyProperty NextDistanceProperty;
        #endregion

        private SingleTimeInput milliSecondInput = null;
        private SingleTimeInput minuteInput = null;
        private SingleTimeInput secondInput = null;

        private const string Part_Minute = "Part_Minute";
        private const string Part_Second = "Part_Second";
        private const string Part_MilliSecond = "Part_MilliSecond";

        /// <summary>
        /// All properties are registered before the default style key is overridden. That override
        /// makes the control look up a theme style keyed on TimeEditer rather than on TextBoxEx.
        /// </summary>
        static TimeEditer()
        {
            SecondProperty = DependencyProperty.Register("Second", typeof(int), typeof(TimeEditer),
                new PropertyMetadata(0));

            MinuteProperty = DependencyProperty.Register("Minute", typeof(int), typeof(TimeEditer),
                new PropertyMetadata(0));
            MilliSecondProperty = DependencyProperty.Register("MilliSecond", typeof(int), typeof(TimeEditer),
                new PropertyMetadata(0));

            // With Min, Max and both distances left at 0, the allowed window is exactly 0, so any
            // non-zero total makes the checks return true.
            MaxMillisecondsProperty = DependencyProperty.Register("MaxMilliseconds", typeof(long), typeof(TimeEditer),
                new PropertyMetadata(0L));

            MinMillisecondsProperty = DependencyProperty.Register("MinMilliseconds", typeof(long), typeof(TimeEditer),
                new PropertyMetadata(0L));

            // PreDistance raises the lower bound of the window and NextDistance lowers the upper
            // bound. Both are in milliseconds, the same unit as the totals.
            PreDistanceProperty = DependencyProperty.Register("PreDistance", typeof(long), typeof(TimeEditer),
                new PropertyMetadata(0L));

            NextDistanceProperty = DependencyProperty.Register("NextDistance", typeof(long), typeof(TimeEditer),
                new PropertyMetadata(0L));

            DefaultStyleKeyProperty.OverrideMetadata(typeof(TimeEditer), new FrameworkPropertyMetadata(typeof(TimeEditer)));
        }
        /// <summary>
        /// 毫秒
        /// </summary>
        public int MilliSecond
        {
            get { return (int)GetValue(MilliSecondProperty); }
            set { SetValue(MilliSecondProperty, value); }
        }

        /// <summary>
        /// 分钟
        /// </summary>
        public int Minute
        {
            get { return (int)GetValue(MinuteProperty); }
            set { SetValue(MinuteProperty, value); }
        }

        /// <summary>
        /// 秒
        /// </summary>
        public int Second
        {
            get { return (int)GetValue(SecondProperty); }
            set { SetValue(SecondProperty, value); }
        }

        /// <summary>
        /// 数据允许的最大时间
        /// </summary>
        public long MaxMilliseconds
        {
            get { return (long)GetValue(MaxMillisecondsProperty); }
            set { SetValue(MaxMillisecondsProperty, value); }
        }

        /// <summary>
        /// 数据允许的最小时间
        /// </summary>
        public long MinMilliseconds
        {
            get { return (long)GetValue(MinMillisecondsProperty); }
            set { SetValue(MinMillisecondsProperty, value); }
        }

        /// <summary>
        /// 和前面的字幕的距离
        /// </summary>
        public long PreDistance
        {
            get { return (long)GetValue(PreDistanceProperty); }
            set { SetValue(PreDistanceProperty, value); }
        }

        /// <summary>
        /// 和后面的字幕的距离
        /// </summary>
        public long NextDistance
        {
            get { return (long)GetValue(NextDistanceProperty); }
            set { SetValue(NextDistanceProperty, value); }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // Each part is used directly once found, so the template must supply all three names
            // as SingleTimeInput for the subscriptions below to succeed.
            minuteInput = this.GetTemplateChild(Part_Minute) as SingleTimeInput;
            secondInput = this.GetTemplateChild(Part_Second) as SingleTimeInput;
            milliSecondInput = this.GetTemplateChild(Part_MilliSecond) as SingleTimeInput;

            // Each BeforeTextChanged check reads the other two fields from the Minute, Second and
            // MilliSecond properties, not from the parts.
            milliSecondInput.OnCarry += MilliSecondInput_OnCarry;
            minuteInput.OnCarry += MinuteInput_OnCarry;
            secondInput.OnCarry += SecondInput_OnCarry;

            milliSecondInput.BeforeTextChanged += MilliSecondInput_BeforeTextChanged;
            minuteInput.BeforeTextChanged += MinuteInput_BeforeTextChanged;
            secondInput.BeforeTextChanged += SecondInput_BeforeTextChanged;
        }

        private bool MinuteInput_BeforeTextChanged(string newValue)
        {
            int min;

            if (int.TryParse(newValue, out min))
            {
                // Worked example: Min 0, PreDistance 500, Max 60000, NextDistance 1000, Second 30,
                // MilliSecond 0. Entering minute "1" gives (60+30)*1000 = 90000, which is above
                // 59000, so the check returns true; entering "0" gives 30000 and returns false.
                // The product is computed in int before the comparison with the long bounds.
                var totalMilliseconds = ((min * 60 + Second) * 1000 + MilliSecond);
                return totalMilliseconds < MinMilliseconds + PreDistance || totalMilliseconds > MaxMilliseconds - NextDistance;
            }

            // Text that does not parse, including an empty field, gets the same true result as an
            // out-of-range total.
            return true;
        }

        private bool SecondInput_BeforeTextChanged(string newValue)
        {
            int second;

            if (int.TryParse(newValue, out second))
            {
                var totalMilliseconds = ((Minute * 60 + second) * 1000 + MilliSecond);
                return totalMilliseconds < MinMilliseconds + PreDistance || totalMilliseconds > MaxMilliseconds - NextDistance;
            }

            return true;
        }

        private bool MilliSecondInput_BeforeTextChanged(string newValue)
        {
            int milliSecond;

            if (int.TryParse(newValue, out milliSecond))
            {
                var totalMilliseconds = ((Minute * 60 + Second) * 1000 + milliSecond);
                return totalMilliseconds < MinMilliseconds + PreDistance || totalMilliseconds > MaxMilliseconds - NextDistance;
            }

            return true;
        }

        /// <summary>
        /// Only Minute is increased here. Resetting Second is left to the second input.
        /// </summary>
        private void SecondInput_OnCarry()
        {
            Minute++;
        }

        /// <summary>
        /// Minutes are the highest field, so a carry from them changes nothing.
        /// </summary>
        private void MinuteInput_OnCarry()
        {
        }

        private void MilliSecondInput_OnCarry()
        {
            // Adds one second when the millisecond field carries. MilliSecond is not changed here.
            Second++;
        }

    }
}
