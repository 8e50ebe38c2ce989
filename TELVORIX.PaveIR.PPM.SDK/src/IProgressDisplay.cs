using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// This interface is being implemented by a gui component that is able to display progress state.
    /// It is being used by a <see cref="ProgressWeak"/> instance, to have a generic interface to pass progress updates.
    /// </summary>
    public interface IProgressDisplay
    {
        /// <summary>
        /// Configures display to indicate a progress update process.
        /// </summary>
        void StartProgress(bool showAnimation, String message);

        /// <summary>
        /// Updates the progress state display.
        /// </summary>
        /// <param name="percent">This parameter is expected within the range: 0..100.</param>
        void UpdateProgress(double percent);

        /// <summary>
        /// Updates the progress message.
        /// </summary>
        void UpdateMessage(string message);

        /// <summary>
        /// Finished the progress display.
        /// </summary>
        void FinishProgress();

        /// <summary>
        /// Ends the display like FinishProgress, but with an error message. Progress here is a
        /// double from 0 to 100, while IReportProgressListener takes an int.
        /// </summary>
        void FinishProgressWithError(string message);
    }
}
