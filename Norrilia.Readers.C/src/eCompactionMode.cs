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

        // Names the readers use: vibration on is Vibratory, rolling without vibration is StaticMode.
        Oscillation = Osz, Static = StaticMode, On = Vibratory, Compacting = Vibratory, Active = Vibratory,
        WorkingWithVibe = Vibratory, CESV = Vibratory, Off = StaticMode, RollerOff = StaticMode,
        IdleNotCompacting = StaticMode, Missing = Unknown, Undetermined = Unknown
    }
}
