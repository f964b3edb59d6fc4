/*
 * Combo box subclass that adds four image properties, for up and down directions each in normal
 * and hover variants, and gives itself its own default style key. The class only stores these
 * images; how and when each is shown is left to the style that the key selects.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace GarraNor.CustomControl.Controls
{
    public class ImageCombox : ComboBox
    {
        /// <summary>
        /// Names are registered as string literals, so renaming a CLR property means changing its
        /// matching string here too.
        /// </summary>
        public static readonly DependencyProperty ComboxDownHoverProperty =
            DependencyProperty.Register("ComboxDownHover", typeof(ImageSource), typeof(ComboBox), new PropertyMetadata(null));

        public static readonly DependencyProperty ComboxDownNormalProperty =
            DependencyProperty.Register("ComboxDownNormal", typeof(ImageSource), typeof(ComboBox), new PropertyMetadata(null));

        public static readonly DependencyProperty ComboxUpNormalProperty =
            DependencyProperty.Register("ComboxUpNormal", typeof(ImageSource), typeof(ComboBox), new PropertyMetadata(null));

        public static readonly DependencyProperty ComboxUpHoverProperty =
            DependencyProperty.Register("ComboxUpHover", typeof(ImageSource), typeof(ComboBox), new PropertyMetadata(null));

        static ImageCombox()
        {
            // Overriding the default style key makes WPF look up a theme style keyed by
            // ImageCombox instead of the stock ComboBox style.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageCombox), new FrameworkPropertyMetadata(typeof(ImageCombox)));
        }

        public ImageSource ComboxUpNormal
        {
            get { return (ImageSource)GetValue(ComboxUpNormalProperty); }
            set { SetValue(ComboxUpNormalProperty, value); }
        }

        public ImageSource ComboxUpHover
        {
            get { return (ImageSource)GetValue(ComboxUpHoverProperty); }
            set { SetValue(ComboxUpHoverProperty, value); }
        }

        public ImageSource ComboxDownNormal
        {
            get { return (ImageSource)GetValue(ComboxDownNormalProperty); }
            set { SetValue(ComboxDownNormalProperty, value); }
        }

        public ImageSource ComboxDownHover
        {
            get { return (ImageSource)GetValue(ComboxDownHoverProperty); }
            set { SetValue(ComboxDownHoverProperty, value); }
        }
    }
}
