/*
 * Works like SliderEx but derives from InputSlider. It places a clickable 12-pixel dot for each
 * inherited tick in the template's "ticksGrid", rebuilding them on every load. Clicking a dot sets
 * Value to its tick and raises the bubbling TickClick event. The dots also show a hand cursor.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Windows.Input;

namespace GarraNor.CustomControl.Controls
{
    public class TickSlider : InputSlider
    {
        private Grid ticksGrid;
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The field stays null when the template has no Grid named "ticksGrid".
            ticksGrid = this.GetTemplateChild("ticksGrid") as Grid;

            // Unsubscribing first keeps a single Loaded handler when the template is reapplied.
            this.Loaded -= TickSlider_Loaded;
            this.Loaded += TickSlider_Loaded;
            this.Focusable = false;
        }

        private void TickSlider_Loaded(object sender, RoutedEventArgs e)
        {
            // Drops the dots of an earlier load, so a slider loaded again has one dot per tick.
            ticksGrid?.Children.Clear();
            foreach (var item in Ticks)
            {
                var ellipse = new Ellipse();
                ellipse.Width = 12;
                ellipse.Height = 12;
                ellipse.HorizontalAlignment = HorizontalAlignment.Left;
                ellipse.VerticalAlignment = VerticalAlignment.Center;
                ellipse.Fill = new SolidColorBrush(Color.FromArgb(255, 240, 240, 240));

                // The dot is centred on the tick's share of ActualWidth. With range 0 to 100, tick
                // 25 and width 400, the result is 0.25*400-6 = 94.
                double left = (item - Minimum) / (Maximum - Minimum) * ActualWidth - 6;

                // These two clamps keep end ticks inside the track: on a 400-wide slider, -6
                // becomes 0 and 394 becomes 388.
                if (left < 0)
                {
                    left = 0;
                }

                if (left + 12 > ActualWidth)
                {
                    left = ActualWidth - 12;
                }

                ellipse.Cursor = Cursors.Hand;

                ellipse.Margin = new Thickness(left, 0, 0, 0);
                // The click handler reads this tick value back from Tag.
                ellipse.Tag = item;
                ellipse.PreviewMouseLeftButtonDown += TickEllipse_MouseLeftButtonDown;

                ticksGrid.Children.Add(ellipse);
            }
        }

        public static readonly DependencyProperty AlwaysShowToolTipProperty =
            DependencyProperty.Register("AlwaysShowToolTip", typeof(bool), typeof(TickSlider), new PropertyMetadata(true));

        /// <summary>
        /// 总是显示文字
        /// </summary>
        public bool AlwaysShowToolTip
        {
            get { return (bool)GetValue(AlwaysShowToolTipProperty); }
            set { SetValue(AlwaysShowToolTipProperty, value); }
        }

        /// <summary>
        /// 定义一个路由事件
        /// </summary>
        public static readonly RoutedEvent TickClickEvent =
            EventManager.RegisterRoutedEvent("TickClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TickSlider));

        public event RoutedEventHandler TickClick { add { AddHandler(TickClickEvent, value); } remove { RemoveHandler(TickClickEvent, value); } }

        private void TickEllipse_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The boxed double in Tag unboxes directly. Setting Value goes through the slider's
            // usual coercion to its range.
            this.Value = (double)(sender as Ellipse).Tag;

            // The source is the clicked dot, so listeners can read which tick was clicked.
            this.RaiseEvent(new RoutedEventArgs(TickClickEvent, sender));
        }
    }
}
