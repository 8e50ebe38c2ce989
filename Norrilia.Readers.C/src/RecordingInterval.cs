namespace Norrilia.Readers
{
    /// <summary>Data recording mode for MDPs</summary>
    public enum RecordingInterval
    {
        /// <summary>Recording mode is not defined</summary>
        Undefined = 0,
        /// <summary>Recording is continuous</summary>
        Continuous = 1,
        /// <summary>User is pulling DP</summary>
        OnDemand = 2
    }
}
