namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// This interface provides a connection to the report generation process for a report builder
    /// instance (implementation of <see cref="IReportBuilder"/>.
    /// It allows passing progress information about the report generation process. Its purpose is
    /// to give the application user good feedback about how the whole report generation process is
    /// being going on.
    /// </summary>
    public interface IReportProgressListener
    {
        /// <summary>
        /// This method should be called by a report builder to pass its current progress state.
        /// The value describes the current state. 0 means: just started, 100 means: finished.
        /// </summary>
        /// <param name="percentage">Let's one report builder instance pass its progress state to the wrapping class.</param>
        void SetProgressPercentage(int percentage);
    }
}
