namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a point in 3d space
    /// </summary>
    public class RENVATEC3DPoint
    {
        /// <summary>
        /// X position
        /// </summary>
        public double X;

        /// <summary>
        /// y position
        /// </summary>
        public double Y;

        /// <summary>
        /// z position
        /// </summary>
        public double Z;
    }
}
