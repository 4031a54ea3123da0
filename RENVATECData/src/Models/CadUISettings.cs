/*
 * Holds the viewer's color, light, leader-line and color-map band settings as plain strings, with
 * no defaults or checks, so each value arrives exactly as it was set.
 */
namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Sets the viewers Backgound, Light, and color settings.
    /// </summary>
    public class CadUISettings
    {
        //Settings used for the Cad Viewer UI

        public string CadBackGroundColor { get; set; }
        public string CadGlobalLightColor { get; set; }
        public string CadFrontLightColor { get; set; }
        public string CadBackLightColor { get; set; }
        public string CadColor { get; set; }
        public string CadEdgeLineColor { get; set; }
        public string CadDefaultColor { get; set; }
        public string CadHoverColor { get; set; }
        public string CadSelectedColor { get; set; }
        public string CadLeaderLineColor { get; set; }
        /// <summary>
        /// Size, length, band limits and band counts are strings too, so any code that needs them
        /// as numbers must parse them and handle text that does not parse.
        /// </summary>
        public string CadLeaderLineSize { get; set; }
        public string CadLeaderLineDefaultLength { get; set; }
        public string ColorMapBandsMinimum { get; set; }
        public string ColorMapBandsMaximum { get; set; }
        public string ColorMapBandsNumberPositive { get; set; }
        public string ColorMapBandsNumberNegative { get; set; }








    }
}
