/*
 * Code-behind of the example window, whose two handlers pass a message and a number to Toast.Show.
 */
using System.Windows;
using GarraNor.CustomControl.Controls;

namespace GarraNor.CustomControl.Example
{
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }

        private void OnTickClick(object sender, RoutedEventArgs e)
        {
            // Attach this handler only to a Slider, since sender is cast to one.
            Toast.Show($"Tick {((System.Windows.Controls.Slider)sender).Value}", 1500);
        }

        private void OnShowToast(object sender, RoutedEventArgs e)
        {
            Toast.Show("Saved", 2000);
        }
    }
}
