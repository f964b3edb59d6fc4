/*
 * Toggle button that shows an icon-font glyph chosen by a Symbol value. Setting Symbol converts it
 * through GetGlyphs into the Glyphs string, so the two stay in step unless Glyphs is set directly
 * afterwards. InnerMargin is a separate spacing value that the constructor forces to zero when the
 * control loads without content.
 */
using System.Windows;
using System.Windows.Documents;
using GarraNor.CustomControl.Extension;

namespace GarraNor.CustomControl.Controls
{
    public class IconFontToggleButton : ToggleButtonEx
    {
        /// <summary>
        /// The default is computed from Symbol.Hand to match SymbolProperty's default, because the
        /// change callback does not run for a default value.
        /// </summary>
        public static readonly DependencyProperty GlyphsProperty =
            DependencyProperty.Register(nameof(Glyphs), typeof(string), typeof(IconFontToggleButton), new PropertyMetadata(Symbol.Hand.GetGlyphs()));


        public static readonly DependencyProperty SymbolProperty =
            DependencyProperty.Register(nameof(Symbol), typeof(Symbol), typeof(IconFontToggleButton), new PropertyMetadata(Symbol.Hand, OnSymbolChanged));

        public static readonly DependencyProperty InnerMarginProperty =
            DependencyProperty.Register(nameof(InnerMargin), typeof(Thickness), typeof(IconFontToggleButton), new PropertyMetadata(new Thickness(0)));

        public IconFontToggleButton()
        {
            // Runs each time the control is loaded, after XAML values are applied, so an icon-only
            // button ends with zero InnerMargin even if one was set.
            Loaded += (s, e) => 
            {

                if (Content == null)
                {
                    InnerMargin = new Thickness(0);
                }
            };
        }

        /// <summary>
        /// 控件定义的 Symbol
        /// </summary>
        public Symbol Symbol
        {
            get => (Symbol)GetValue(SymbolProperty);
            set => SetValue(SymbolProperty, value);
        }

        public string Glyphs
        {
            get => (string)GetValue(GlyphsProperty);
            set => SetValue(GlyphsProperty, value);
        }

        public Thickness InnerMargin
        {
            get => (Thickness)GetValue(InnerMarginProperty);
            set => SetValue(InnerMarginProperty, value);
        }

        /// <summary>
        /// 控件定义的 Symbol
        /// </summary>
        private static void OnSymbolChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Glyphs is set as a local value, so a later direct set of Glyphs wins until Symbol
            // changes again.
            if (d is IconFontToggleButton button)
            {
                if (e.NewValue is Symbol icon)
                {
                    button.Glyphs = icon.GetGlyphs();
                }
            }
        }
    }
}
