/*
 * Holds a text colour, a font and a flag named TextColorIndepended, all set by the constructor and
 * changeable afterwards through public setters.
 */
namespace GaldaTix.MapMarket
{
    using System.Drawing;

    public class TrackCommonProperties
    {
        public TrackCommonProperties(bool textColorIndepended, Color textColor, Font font)
        {
            this.TextColorIndepended = textColorIndepended;
            this.TextColor = textColor;
            this.Font = font;
        }

        public bool TextColorIndepended{ get; set; }
        public Color TextColor{ get; set; }
        public Font Font { get; set; }
    }
}
