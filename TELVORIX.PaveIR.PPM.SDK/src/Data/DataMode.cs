namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Defines how the recorded information is to be interpreted.
    /// </summary>
    public enum DataMode
    {
        /// <summary>
        /// PaveIR is 0, so it is the default of an unset field.
        /// </summary>
        PaveIR = 0,
        PaveTM = 1
    }
}
