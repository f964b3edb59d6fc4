/*
 * Check box that stores images for checked and unchecked states in normal, hover and pressed
 * variants, plus an image size and two tooltip strings, all as dependency properties for a
 * template or bindings to read. Three getters add fallbacks: hover falls back to the normal
 * checked image, and pressed falls back to hover and then to normal. The only behaviour override
 * centres a ToolTip element horizontally over the box when it opens.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace GarraNor.CustomControl.Controls
{
    public class ImageCheckBox:CheckBox
    {
        /// <summary>
        /// Image size defaults to 16 by 16; the literal is written as 16.0 because the metadata
        /// default must match the registered double type.
        /// </summary>
        public static readonly DependencyProperty ImageHeightProperty =
            DependencyProperty.Register(nameof(ImageHeight), typeof(double), typeof(ImageCheckBox), new PropertyMetadata(16.0));

        public static readonly DependencyProperty ImageWidthProperty =
            DependencyProperty.Register(nameof(ImageWidth), typeof(double), typeof(ImageCheckBox), new PropertyMetadata(16.0));

        public static readonly DependencyProperty CheckedPressedImageProperty =
            DependencyProperty.Register(nameof(CheckedPressedImage), typeof(ImageSource), typeof(ImageCheckBox), new PropertyMetadata(null));

        public static readonly DependencyProperty CheckedTipProperty =
            DependencyProperty.Register(nameof(CheckedTip), typeof(string), typeof(ImageCheckBox), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty UnCheckedTipProperty =
            DependencyProperty.Register(nameof(UnCheckedTip), typeof(string), typeof(ImageCheckBox), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty CheckedNormalImageProperty =
            DependencyProperty.Register(nameof(CheckedNormalImage), typeof(ImageSource), typeof(ImageCheckBox), new PropertyMetadata(null));

        public static readonly DependencyProperty CheckedHoverImageProperty =
            DependencyProperty.Register(nameof(CheckedHoverImage), typeof(ImageSource), typeof(ImageCheckBox), new PropertyMetadata(null));

        public static readonly DependencyProperty UnCheckedNormalImageProperty =
            DependencyProperty.Register(nameof(UnCheckedNormalImage), typeof(ImageSource), typeof(ImageCheckBox), new PropertyMetadata(null));

        public static readonly DependencyProperty UnCheckedHoverImageProperty =
            DependencyProperty.Register(nameof(UnCheckedHoverImage), typeof(ImageSource), typeof(ImageCheckBox), new PropertyMetadata(null));

        /// <summary>
        /// ToolTipOpening事件
        /// </summary>
        /// <param name="e"></param>
        protected override void OnToolTipOpening(ToolTipEventArgs e)
        {
            // The as-cast yields null when ToolTip holds plain text or other content, so only an
            // explicit ToolTip element gets centred.
            var tooltip = this.ToolTip as System.Windows.Controls.ToolTip;

            if (tooltip != null)
            {
                // Measuring fills DesiredSize, so the offset can be computed before the popup has
                // laid itself out.
                tooltip.Measure(new Size(300, 300));

                // Half the width difference centres the tip: a 100-wide box and a 60-wide tip give
                // (100 - 60) / 2 = 20, while a tip wider than the box gives a negative offset and
                // overhangs equally on both sides.
                tooltip.HorizontalOffset = (this.ActualWidth - tooltip.DesiredSize.Width) / 2;
            }

            // The base call comes after the offset is set, so the popup opens at the adjusted
            // position.
            base.OnToolTipOpening(e);
        }

        /// <summary>
        /// 选择提示信息
        /// </summary>
        public string CheckedTip
        {
            get { return (string)GetValue(CheckedTipProperty); }
            set { SetValue(CheckedTipProperty, value); }
        }
        /// <summary>
        /// 取消选择提示信息
        /// </summary>
        public string UnCheckedTip
        {
            get { return (string)GetValue(UnCheckedTipProperty); }
            set { SetValue(UnCheckedTipProperty, value); }
        }
        /// <summary>
        /// 选择状态-默认图片
        /// </summary>
        public ImageSource CheckedNormalImage
        {
            get { return (ImageSource)GetValue(CheckedNormalImageProperty); }
            set { SetValue(CheckedNormalImageProperty, value); }
        }
        
        /// <summary>
        /// 选择状态-鼠标经过未按下
        /// </summary>
        public ImageSource CheckedHoverImage
        {
            // The fallback lives only in the CLR getter; a template binding to
            // CheckedHoverImageProperty reads the raw value and still sees null when it is unset.
            get { return GetValue(CheckedHoverImageProperty) as ImageSource ?? CheckedNormalImage; }
            set { SetValue(CheckedHoverImageProperty, value); }
        }
        
        /// <summary>
        /// 取消选择状态-默认图片
        /// </summary>
        public ImageSource UnCheckedNormalImage
        {
            get { return (ImageSource)GetValue(UnCheckedNormalImageProperty); }
            set { SetValue(UnCheckedNormalImageProperty, value); }
        }
        
        /// <summary>
        /// 取消选择状态-经过未按下
        /// </summary>
        public ImageSource UnCheckedHoverImage
        {
            // Unlike the checked hover image, this getter adds no fallback to
            // UnCheckedNormalImage.
            get { return (ImageSource)GetValue(UnCheckedHoverImageProperty); }
            set { SetValue(UnCheckedHoverImageProperty, value); }
        }
        
        /// <summary>
        /// 选择状态-按下
        /// </summary>
        public ImageSource CheckedPressedImage
        {
            // Chain example: with only CheckedNormalImage set, pressed resolves to it; with a
            // hover image also set, pressed shows the hover image instead.
            get { return GetValue(CheckedPressedImageProperty) as ImageSource ?? CheckedHoverImage?? CheckedNormalImage; }
            set { SetValue(CheckedPressedImageProperty, value); }
        }
        
        /// <summary>
        /// 图片的宽度
        /// </summary>
        public double ImageWidth
        {
            get { return (double)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }
        
        /// <summary>
        /// 图片的高度
        /// </summary>
        public double ImageHeight
        {
            get { return (double)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }
    }
}
