using System.Windows.Controls.Primitives;

namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// Toggle button base of AutoToggleButton.
    /// </summary>
    public class ImageToggleButton : ToggleButton
    {
    }
}
