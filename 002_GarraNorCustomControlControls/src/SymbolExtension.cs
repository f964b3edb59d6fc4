using GarraNor.CustomControl.Controls;

namespace GarraNor.CustomControl.Extension
{
    public static class SymbolExtension
    {
        /// <summary>
        /// The glyph text of a symbol, e.g. Symbol.Hand gives "\ue60a".
        /// </summary>
        public static string GetGlyphs(this Symbol symbol)
        {
            return char.ConvertFromUtf32((int)symbol);
        }
    }
}
