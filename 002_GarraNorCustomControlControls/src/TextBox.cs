/*
 * Adds a Placeholder dependency property to the standard text box, which holds any object and
 * defaults to null; nothing in this class displays it.
 */
using System.Windows;

namespace GarraNor.CustomControl.Controls
{
    public class TextBox : System.Windows.Controls.TextBox
    {
        public static readonly DependencyProperty PlaceholderProperty = DependencyProperty.Register("Placeholder", typeof(object), typeof(TextBox), new PropertyMetadata(null));

        public object Placeholder
        {
            get { return GetValue(PlaceholderProperty); }
            set { SetValue(PlaceholderProperty, value); }
        }
    }
}
