using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// Interface defining functionality for a project exporter. The purpose of this interface is to provide an extension for external software.
    /// Therefore an exporter provides methods to get a proper file extension for exported projects and a combo box definition for file save dialogs.
    /// </summary>
    public interface IProjectExporter
    {
        /// <summary>
        /// Gets a file name extension for exported projects using this exporter version.
        /// </summary>
        String FileExtension { get; }

        /// <summary>
        /// Gets a string describing the file content that will be exported.
        /// </summary>
        String FileFormatDescription { get; }

        /// <summary>
        /// Exports a project using the given dataprovider and saves the output on the given file name location.
        /// </summary>
        void ExportProject(Data.IProjectDataProvider dataProvider, String fileName);
    }
}
