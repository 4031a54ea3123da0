namespace RENVATEC.Data.Models
{
    /// <summary>
    /// Defines a 3d vector
    /// </summary>
    public class RENVATEC3DVector
    {
        /// <summary>
        /// The I direction component
        /// </summary>
        public double I;

        /// <summary>
        /// The J direction component
        /// </summary>
        public double J;

        /// <summary>
        /// The K direction component
        /// </summary>
        public double K;
    }
}
