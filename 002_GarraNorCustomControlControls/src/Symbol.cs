namespace GarraNor.CustomControl.Controls
{
    /// <summary>
    /// Icon-font symbols. Each value is the code point of its glyph.
    /// </summary>
    public enum Symbol
    {
        Hand = 0xe60a
    }
}
