namespace Norrilia.Readers
{
    /// <summary>Material type being compacted</summary>
    public enum eMaterialType
    {
        /// <summary>Undefined</summary>
        Undefined = 0,
        /// <summary>Soil</summary>
        Soil,
        /// <summary>Asphalt</summary>
        Asphalt
    }
}
