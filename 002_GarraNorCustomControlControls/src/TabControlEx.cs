/*
 * Extends TabControl with dependency properties that hold styling values for its template: header
 * width and height, header background and padding, content padding, and three corner radii. None
 * of these properties has a change callback and no code reads them here. They take effect only
 * through whatever a style or template binds to them.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace GarraNor.CustomControl.Controls
{
    public class TabControlEx : TabControl
    {
        /// <summary>
        /// TabItem宽度
        /// 注意避免design time下的Auto 变成 NaN
        /// </summary>
        public static readonly DependencyProperty TabHeaderWidthProperty =
            DependencyProperty.Register("TabHeaderWidth", typeof(double), typeof(TabControlEx), new PropertyMetadata(double.NaN));

        /// <summary>
        /// TabItem宽度
        /// </summary>
        public double TabHeaderWidth
        {
            // GetValue returns object, so the stored double is unboxed here. A value set from XAML
            // must therefore arrive as a double.
            get { return (double)GetValue(TabHeaderWidthProperty); }
            set { SetValue(TabHeaderWidthProperty, value); }
        }

        /// <summary>
        /// 选项卡的圆角，当选中时选项卡包含该属性
        /// </summary>
        public static readonly DependencyProperty HeaderCornerRadiusProperty =
            DependencyProperty.Register("HeaderCornerRadius", typeof(CornerRadius), typeof(TabControlEx),
            new PropertyMetadata(new CornerRadius()));

        /// <summary>
        /// 选项卡的圆角，当选中时选项卡包含该属性
        /// </summary>
        public CornerRadius HeaderCornerRadius
        {
            get { return (CornerRadius)GetValue(HeaderCornerRadiusProperty); }
            set { SetValue(HeaderCornerRadiusProperty, value); }
        }

        /// <summary>
        /// TabItem高度
        /// 注意避免design time下的Auto 变成 NaN
        /// </summary>
        public static readonly DependencyProperty TabHeaderHeightProperty =
            DependencyProperty.Register("TabHeaderHeight", typeof(double), typeof(TabControlEx), new PropertyMetadata(double.NaN));

        /// <summary>
        /// TabItem高度
        /// </summary>
        public double TabHeaderHeight
        {
            get { return (double)GetValue(TabHeaderHeightProperty); }
            set { SetValue(TabHeaderHeightProperty, value); }
        }

        /// <summary>
        /// TabItem背景
        /// </summary>
        public static readonly DependencyProperty HeaderBackgroundProperty =
            DependencyProperty.Register("HeaderBackground", typeof(Brush), typeof(TabControlEx), new PropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// TabItem背景
        /// </summary>
        public Brush HeaderBackground
        {
            get { return (Brush)GetValue(HeaderBackgroundProperty); }
            set { SetValue(HeaderBackgroundProperty, value); }
        }
       

        /// <summary>
        /// TabItem中文字区域物理边距
        /// </summary>
        public static readonly DependencyProperty HeaderPaddingProperty =
            DependencyProperty.Register("HeaderPadding", typeof(Thickness), typeof(TabControlEx), new PropertyMetadata(new Thickness(0)));

        /// <summary>
        /// TabItem中文字区域物理边距
        /// </summary>
        public Thickness HeaderPadding
        {
            get { return (Thickness)GetValue(HeaderPaddingProperty); }
            set { SetValue(HeaderPaddingProperty, value); }
        }

        /// <summary>
        /// ContentPanel.Padding
        /// </summary>
        public static readonly DependencyProperty ContentPaddingProperty =
            DependencyProperty.Register("ContentPadding", typeof(Thickness), typeof(TabControlEx), new PropertyMetadata(new Thickness(0)));

        /// <summary>
        /// ContentPanel.Padding
        /// </summary>
        public Thickness ContentPadding
        {
            get { return (Thickness)GetValue(ContentPaddingProperty); }
            set { SetValue(ContentPaddingProperty, value); }
        }

        /// <summary>
        /// 内容容器的圆角，当选中时内容容器包含该属性
        /// </summary>
        public static readonly DependencyProperty ContentCornerRadiusProperty =
            DependencyProperty.Register("ContentCornerRadius", typeof(CornerRadius), typeof(TabControlEx),
            new PropertyMetadata(new CornerRadius()));

        /// <summary>
        /// 内容容器的圆角，当选中时内容容器包含该属性
        /// </summary>
        public CornerRadius ContentCornerRadius
        {
            get { return (CornerRadius)GetValue(ContentCornerRadiusProperty); }
            set { SetValue(ContentCornerRadiusProperty, value); }
        }

        /// <summary>
        /// 集合圆角
        /// </summary>
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(TabControlEx),
            new PropertyMetadata(new CornerRadius()));

        /// <summary>
        /// 集合圆角
        /// </summary>
        public CornerRadius CornerRadius
        {
            get { return (CornerRadius)GetValue(CornerRadiusProperty); }
            set { SetValue(CornerRadiusProperty, value); }
        }
    }
}
