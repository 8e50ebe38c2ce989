namespace Norrilia.Readers
{
    /// <summary>Compaction Mode</summary>
    public enum eCompactionMode : byte
    {
        /// <summary>Unknown - initial value</summary>
        Unknown = 0x00,
        /// <summary>Vibratory</summary>
        Vibratory = 0x01,
        /// <summary>Oscillation</summary>
        Osz = 0x02,
        /// <summary>Static</summary>
        StaticMode = 0x03,
        /// <summary>Tire</summary>
        Tire = 0x04,
    }
}
