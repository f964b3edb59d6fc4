/*
 * Shows short messages that fade in and out over one host panel. Setting the attached ToastParent
 * to true on a Panel makes that panel the static host shared by all toasts. Show creates a Toast
 * holding the text and display time, then adds it to the host on the application dispatcher. When
 * the template is applied, the toast fades in, waits, fades out and removes itself from its
 * parent.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Threading.Tasks;

namespace GarraNor.CustomControl.Controls
{
    public class Toast : Control
    {
        /// <summary>
        /// 标记布局容器
        /// </summary>
        public static readonly DependencyProperty ToastParentProperty =
           DependencyProperty.RegisterAttached("ToastParent", typeof(bool), typeof(Toast), new PropertyMetadata(false, (o, args) =>
           {
               // Only a true value registers a host, and setting false later does not clear it. If
               // several panels are marked, the last one wins.
               if ((bool)args.NewValue)
               {
                   if (o is Panel panel)
                   {
                       SetToastPanel(panel);
                   }
               }
           }));

        private static Panel contentPanel;

        /// <summary>
        /// async void lets the timed fade sequence run after the template is applied without
        /// blocking it. The steps continue on the UI thread between the delays.
        /// </summary>
        public override async void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // The template must contain a TextBlock named Part_Content, and the title is copied
            // into it once here.
            txtContent = GetTemplateChild("Part_Content") as TextBlock;
            txtContent.Text = Title;

            DoubleAnimation animation = new DoubleAnimation()
            {
                From = 0,
                To = 1,
                AccelerationRatio = 0.5,
                Duration = new Duration(TimeSpan.FromSeconds(0.3))
            };

            this.BeginAnimation(Control.OpacityProperty, animation);

            // The extra 300 ms covers the fade-in, so full opacity lasts interval ms.
            // Show("Saved", 2000) stays on screen about 2.6 s in all.
            await Task.Delay(interval + 300);

            DoubleAnimation animation1 = new DoubleAnimation()
            {
                From = 1,
                To = 0,
                AccelerationRatio = 0.5,
                Duration = new Duration(TimeSpan.FromSeconds(0.3))
            };

            this.BeginAnimation(Control.OpacityProperty, animation1);

            // Waiting out the fade-out before removal keeps the toast visible until it is fully
            // transparent.
            await Task.Delay(300);

            (Parent as Panel)?.Children.Remove(this);

        }

        private TextBlock txtContent;
        /// <summary>
        /// This is set only through the object initializer in Show.
        /// </summary>
        private int interval;

        public static void SetToastParent(DependencyObject element, bool value)
        {
            element.SetValue(ToastParentProperty, value);
        }

        public static bool GetToastParent(DependencyObject element)
        {
            return (bool)element.GetValue(ToastParentProperty);
        }


        /// <summary>
        /// 设置用什么内容提醒信息的容器
        /// </summary>
        /// <param name="panel"></param>
        private static void SetToastPanel(Panel panel)
        {
            contentPanel = panel;
        }

        /// <summary>
        /// 标题
        /// </summary>
        public static readonly DependencyProperty TitleProperty =
           DependencyProperty.Register("Title", typeof(string), typeof(Toast), new PropertyMetadata(""));

        /// <summary>
        /// 标题
        /// </summary>
        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        /// <summary>
        /// milliseconds is the display time. A panel must already be marked with
        /// ToastParent=true, or the add fails.
        /// </summary>
        public static void Show(string content, int milliseconds)
        {
            var growl = new Toast()
            {
                interval = milliseconds,
                Title = content
            };
            InitialUI(growl);
        }

        /// <summary>
        /// Dispatcher.Invoke is synchronous, so Show returns only after the toast has been added to
        /// the host panel.
        /// </summary>
        private static void InitialUI(Toast growl)
        {
            //确保垂死中在主线程调用Panel
            Application.Current.Dispatcher.Invoke(() =>
            {
                contentPanel.Children.Add(growl);
            });
        }
    }
}
