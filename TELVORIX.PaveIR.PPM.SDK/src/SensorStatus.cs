namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// Enumeration to declare status flags for sensors.
    /// </summary>
    public enum SensorStatus : byte
    {
        /// <summary>
        /// Stored as a byte. OK is 0, so a zeroed status reads as OK.
        /// </summary>
        OK = 0x00,
		Missing = 0x01,
        GeneralError = 0x02,
        // Names used by V7 (Available/NA/Ignored) and V8 (Active/Inactive/Faulty) files; same values as DraraRen.SDK.SensorStatus.
        Available = OK, Active = OK,
        NA = Missing, Inactive = Missing,
        Ignored = GeneralError, Faulty = GeneralError
    };
}
