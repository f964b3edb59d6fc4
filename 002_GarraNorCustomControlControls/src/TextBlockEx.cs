/*
 * Extends TextBlock to build its Inlines from the Format string. Format is split on the separators
 * listed in FormatSigns. Any piece that is a valid index into the comma-separated FormatReplaces
 * is shown as that replacement, semibold at size 13 in FormatForeground; other pieces are shown as
 * plain text. The text is rebuilt on Loaded and whenever any of the four format properties
 * changes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace GarraNor.CustomControl.Controls
{
    public class TextBlockEx : TextBlock
    {
        /// <summary>
        /// All four format properties share OnChanged, so changing any one of them rebuilds the
        /// whole text.
        /// </summary>
        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(string), typeof(TextBlockEx), new PropertyMetadata("", OnChanged));

        public static readonly DependencyProperty FormatForegroundProperty =
            DependencyProperty.Register("FormatForeground", typeof(Brush), typeof(TextBlockEx), new PropertyMetadata(Brushes.Black, OnChanged));

        /// <summary>
        /// The sign list is itself comma-separated, so the default "{,}" gives the separators "{"
        /// and "}". A comma can never act as a separator.
        /// </summary>
        public static readonly DependencyProperty FormatSignsProperty =
            DependencyProperty.Register("FormatSigns", typeof(string), typeof(TextBlockEx), new PropertyMetadata("{,}", OnChanged));

        public static readonly DependencyProperty FormatReplacesProperty =
            DependencyProperty.Register("FormatReplaces", typeof(string), typeof(TextBlockEx), new PropertyMetadata("100", OnChanged));

        public TextBlockEx()
        {
            // Change callbacks do not run for properties left at their defaults, so the rebuild on
            // Loaded covers a control where nothing was set.
            this.Loaded += TextBlockEx_Loaded;
        }

        private void TextBlockEx_Loaded(object sender, RoutedEventArgs e)
        {
            UpdateText();
        }

        /// <summary>
        /// 格式化的内容
        /// </summary>
        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        static void OnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var textblock = d as TextBlockEx;

            if (textblock != null)
            {
                textblock.UpdateText();
            }
        }

        void UpdateText()
        {
            // Clearing first makes each rebuild replace the earlier runs rather than append to
            // them.
            Inlines.Clear();

            string[] signs = FormatSigns.Split(new char[] { ',' });

            // Worked example: Format "Score {0} of {1}" with the default signs gives "Score ",
            // "0", " of ", "1". With FormatReplaces "100", "0" becomes "100", and "1" stays
            // literal because the list has only one entry. RemoveEmptyEntries drops the empty
            // piece between adjacent signs such as "}{".
            string[] strList = Format.Split(signs, StringSplitOptions.RemoveEmptyEntries);

            // Entries are not trimmed, so "a, b" yields " b" with its leading space.
            string[] arrFormatReplaces = FormatReplaces.Split(new char[] { ',' });

            foreach (var item in strList)
            {
                int idx;

                // Any piece that is entirely an integer counts as an index, whether or not it sat
                // between signs. A negative index or one at or past the count is shown as literal text.
                if (int.TryParse(item, out idx) && idx >= 0 && arrFormatReplaces.Length > idx)
                {
                    Inlines.Add(new Run(arrFormatReplaces[idx])
                    {
                        Foreground = FormatForeground,
                        FontWeight = FontWeights.SemiBold,
                        FontSize = 13
                    });
                }
                else
                {
                    // Literal pieces keep the control's FontWeight and get no Foreground, so they
                    // take the TextBlock's own colour.
                    Inlines.Add(new Run(item) { FontWeight = FontWeight });
                }
            }

        }

        public Brush FormatForeground
        {
            get { return (Brush)GetValue(FormatForegroundProperty); }
            set { SetValue(FormatForegroundProperty, value); }
        }

        public string FormatSigns
        {
            get { return (string)GetValue(FormatSignsProperty); }
            set { SetValue(FormatSignsProperty, value); }
        }

        /// <summary>
        /// 格式化替换 使用",”分割
        /// </summary>
        public string FormatReplaces
        {
            get { return (string)GetValue(FormatReplacesProperty); }
            set { SetValue(FormatReplacesProperty, value); }
        }
    }
}
