/*
 * Extends TextBox with a Placeholder value of any type for the template to show, and with an
 * optional key filter that restricts typing to digits when NumberOnly is true.
 */
using System.Windows;
using System.Windows.Input;

namespace GarraNor.CustomControl.Controls
{
    public class TextBoxEx : System.Windows.Controls.TextBox
    {
        #region "属性"

        public static readonly DependencyProperty PlaceholderProperty =
            DependencyProperty.Register("Placeholder", typeof(object), typeof(TextBoxEx), new PropertyMetadata(null));

        /// <summary>
        /// 背景文字
        /// </summary>
        public object Placeholder
        {
            get { return GetValue(PlaceholderProperty); }
            set { SetValue(PlaceholderProperty, value); }
        }

        public static readonly DependencyProperty NumberOnlyProperty =
            DependencyProperty.Register("NumberOnly", typeof(bool), typeof(TextBoxEx), new PropertyMetadata(false));

        public bool NumberOnly
        {
            get { return (bool)GetValue(NumberOnlyProperty); }
            set { SetValue(NumberOnlyProperty, value); }
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            // The filter runs in the preview stage, so a key marked handled here never reaches
            // bubbling KeyDown handlers.
            if (NumberOnly)
            {
                // Only top-row digits without Shift, keypad digits and Backspace get through. Arrows,
                // Delete, Tab and all other keys are swallowed while NumberOnly is true.
                if ((e.Key >= Key.D0 && e.Key <= Key.D9 && (Keyboard.Modifiers & ModifierKeys.Shift) == 0) || (e.Key >= Key.NumPad0 && e.Key <= Key.NumPad9) || e.Key == Key.Back)
                {
                    // Clearing Handled lets an allowed key through even if it arrived already
                    // marked as handled.
                    e.Handled = false;
                }
                else
                {
                    e.Handled = true;
                }
            }

            base.OnPreviewKeyDown(e);
        }

        #endregion
    }
}
