/*
 * Extends Slider to draw a 12-pixel light-grey dot for each entry in Ticks inside the template's
 * "ticksGrid" panel, placed in proportion to the slider's range. OnApplyTemplate finds that panel
 * and hooks Loaded, and each load rebuilds the dots. Clicking a dot sets Value to that tick and
 * raises the bubbling TickClick event.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Windows.Input;

namespace GarraNor.CustomControl.Controls
{
    public class SliderEx : Slider
    {
        private Grid ticksGrid;
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The as cast leaves the field null when the template has no part of that name, or
            // when that part is not a Grid.
            ticksGrid = this.GetTemplateChild("ticksGrid") as Grid;

            // Removing the handler before adding it keeps one subscription when the template is
            // applied more than once, so each load builds the dots only once.
            this.Loaded -= SliderEx_Loaded;
            this.Loaded += SliderEx_Loaded;
            this.Focusable = false;
        }

        private void SliderEx_Loaded(object sender, RoutedEventArgs e)
        {
            // Drops the dots of an earlier load, so a slider loaded again has one dot per tick.
            ticksGrid?.Children.Clear();
            // Dots are placed on each load, using the width the slider has at that time.
            foreach (var item in Ticks)
            {
                var ellipse = new Ellipse();
                ellipse.Width = 12;
                ellipse.Height = 12;
                ellipse.HorizontalAlignment = HorizontalAlignment.Left;
                ellipse.VerticalAlignment = VerticalAlignment.Center;
                ellipse.Fill = new SolidColorBrush(Color.FromArgb(255, 240, 240, 240));

                // Subtracting 6, half the dot's width, centres the dot on the tick. With Minimum
                // 0, Maximum 10, tick 5 and ActualWidth 200, the result is 5/10*200-6 = 94, which
                // puts the dot's centre at 100.
                double left = (item - Minimum) / (Maximum - Minimum) * ActualWidth - 6;

                // A tick at Minimum gives -6, which this clamps to 0 so the dot stays inside the
                // track.
                if (left < 0)
                {
                    left = 0;
                }

                // A tick at Maximum on a 200-wide slider gives 194, and 194+12 > 200, so the dot
                // moves back to 188.
                if (left + 12 > ActualWidth)
                {
                    left = ActualWidth - 12;
                }

                ellipse.Margin = new Thickness(left, 0, 0, 0);
                // The tick value is stored on the dot and read back by the click handler.
                ellipse.Tag = item;
                ellipse.PreviewMouseLeftButtonDown += TickEllipse_MouseLeftButtonDown;

                ticksGrid.Children.Add(ellipse);
            }
        }

        public static readonly DependencyProperty AlwaysShowToolTipProperty =
            DependencyProperty.Register("AlwaysShowToolTip", typeof(bool), typeof(SliderEx), new PropertyMetadata(true));

        public bool AlwaysShowToolTip
        {
            get { return (bool)GetValue(AlwaysShowToolTipProperty); }
            set { SetValue(AlwaysShowToolTipProperty, value); }
        }

        /// <summary>
        /// 定义一个路由事件
        /// </summary>
        public static readonly RoutedEvent TickClickEvent =
            EventManager.RegisterRoutedEvent("TickClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SliderEx));

        public event RoutedEventHandler TickClick { add { AddHandler(TickClickEvent, value); } remove { RemoveHandler(TickClickEvent, value); } }

        private void TickEllipse_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Ticks holds doubles, so the boxed Tag unboxes straight to double.
            this.Value = (double)(sender as Ellipse).Tag;

            // The clicked dot is the event source, so handlers can read its Tag.
            this.RaiseEvent(new RoutedEventArgs(TickClickEvent, sender));
        }

    }
}
