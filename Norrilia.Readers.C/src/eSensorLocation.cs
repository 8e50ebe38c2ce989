namespace Norrilia.Readers
{
    /// <summary>Sensor Location</summary>
    public enum eSensorLocation : byte
    {
        /// <summary>Unknown</summary>
        Unknown = 0,
        /// <summary>Left</summary>
        Left,
        /// <summary>Right</summary>
        Right
    }
}
