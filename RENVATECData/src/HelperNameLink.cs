namespace RENVATEC.Data
{
    /// <summary>
    /// Helper class to hold link  
    /// </summary>
    public class HelperNameLink
    {
        public string Name { get; set; }
        public string Link { get; set; }
    }
}
