namespace Norrilia.Readers
{
    /// <summary>Direction of travel</summary>
    public enum eRollerDirection : byte
    {
        /// <summary>Unknown Speed</summary>
        Unknown = 0x00,
        /// <summary>Moving Forward</summary>
        Forward = 0x01,
        /// <summary>Moving Reverse</summary>
        Reverse = 0x02,
        /// <summary>Speed Too Slow</summary>
        Neutral = 0x03,

        // Names the readers use.
        Backward = Reverse, ClockWise = Forward, AntiClockWise = Reverse, None = Unknown, Off = Unknown
    }
}
