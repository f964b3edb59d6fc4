using System.Windows.Controls.Primitives;

namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// Toggle button base of IconFontToggleButton.
    /// </summary>
    public class ToggleButtonEx : ToggleButton
    {
    }
}
