using System;
using TELVORIX.PaveIR.PPM.SDK.ReportCreation;
  
namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// Report builder decleration for passing a report creator to a report generator dll.
    /// The purpose of this interface is to decouple the whole report generation process from callers.
    /// It allows choosing between the same datasource for different report templates and vice versa.
    /// </summary>
    public interface IReportBuilder
    {
        /// <summary>
        /// A string describing the report type the <see cref="BuildReport"/> method will produce.
        /// </summary>
        String ReportName { get; }

		/// <summary>
		/// BuildReport receives an empty document plus a listener that takes an int from 0 to 100.
		/// Abort must stop creation even after BuildReport has started.
		/// </summary>
		PluginPreferencesView[] PreferencesViews { get; }

        /// <summary>
        /// Creates a fully defined report using apps data from a project manager and passes it to a report creator instance.
        /// </summary>
        /// <param name="reportCreator">An empty report pdf document ready to be filled with content.</param>
        void BuildReport(IProjectManager projectManager, ReportCreator reportCreator, IReportProgressListener progressListener);

        /// <summary>
        /// This method must be overridden in order to terminate report creation even if the pdf documents is set and the report
        /// creation is started.
        /// </summary>
        void Abort();
    }
}
