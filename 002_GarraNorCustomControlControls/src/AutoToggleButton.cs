/*
 * Makes the toggle button momentary: a left press captures the mouse and checks it, the release
 * frees the capture and unchecks it, and the tooltip is centred over the button.
 */
using System.Windows.Controls;
using System.Windows.Input;

namespace GarraNor.CustomControl.Controls
{
    public class AutoToggleButton : ImageToggleButton
    {
        public AutoToggleButton()
        {
            PreviewMouseLeftButtonDown += AutoToggleButton_PreviewMouseLeftButtonDown;
            PreviewMouseLeftButtonUp += AutoToggleButton_MouseUp;
        }

        protected override void OnToolTipOpening(ToolTipEventArgs e)
        {
            var toolTip = ToolTip as System.Windows.Controls.ToolTip;
            if (toolTip != null)
            {
                toolTip.Measure(new System.Windows.Size(300, 300));
                // Measuring first fills DesiredSize; for example, a 100-wide button and a 60-wide
                // tooltip give an offset of (100 - 60) / 2 = 20.
                toolTip.HorizontalOffset = (ActualWidth - toolTip.DesiredSize.Width) / 2;
            }
            base.OnToolTipOpening(e);
        }

        private void AutoToggleButton_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The capture lets the release still reach this button if the pointer has left it.
            CaptureMouse();
            IsChecked = true;
            e.Handled = true;
        }

        private void AutoToggleButton_MouseUp(object sender, MouseButtonEventArgs e)
        {
            ReleaseMouseCapture();
            IsChecked = false;
            e.Handled = false;
        }
    }
}
