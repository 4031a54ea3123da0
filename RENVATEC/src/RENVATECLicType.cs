namespace RENVATEC
{
    /// <summary>
    /// Values are explicit and non-contiguous, and casting any unlisted int still yields an unnamed
    /// value.
    /// </summary>
    public enum RENVATECLicType
    {
        PlantView = 230,
        ProductView = 231,
        PulseView = 237,
        FactoryCount = 241
    }
}
