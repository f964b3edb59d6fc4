using System.Windows.Controls;

namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// Slider base of TickSlider.
    /// </summary>
    public class InputSlider : Slider
    {
    }
}
