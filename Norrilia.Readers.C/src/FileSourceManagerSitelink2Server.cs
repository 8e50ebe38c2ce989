using ICSharpCode.SharpZipLib.Zip;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;
using LORDATIX;

namespace Norrilia.Readers
{
    /// <summary>
    /// Manager whose sources are entries of one zip report package, extracted on demand into
    /// "sitelink2" under the temp path.
    /// </summary>
    public class FileSourceManagerSitelink2Server : NorriliaFileSourceManager
    {
        /// <summary>
        /// Holds the open archive so RetrieveData can extract entries later. It is closed on
        /// dispose or when a new zip is added.
        /// </summary>
        private ZipFile ReportZip { get; set; }
        private string TempPath { get; }

        private IDataFileReaderFactory DataFileReaderFactory { get; }

        public FileSourceManagerSitelink2Server(string tempPath, IDataFileReaderFactory dataFileReaderFactory)
        {
            TempPath = tempPath;
            DataFileReaderFactory = dataFileReaderFactory;
        }

        protected override void Dispose(bool disposing)
        {
            ReportZip?.Close();
            base.Dispose(disposing);
        }

        public override FileSourceReader CreateReader(FileSource aoSource)
        {
            return DataFileReaderFactory.CreateReader(LookupTables, MappingPath, DataFileType.TDS);
        }

        public override void DetermineFileTypes()
        {
            foreach (FileSource item in FileSources)
            {
                // All sources get major type 1 and minor type 1.
                item.MajorTypeID = 1;
                item.MinorTypeID = 1;
            }
        }

        /// <summary>
        /// Loops through the keys previously used by another FileSourceManager for help in determining
        /// if this manager's sources match up with one loaded in the 
        /// </summary>
        /// <param name="aPrevious"></param>
        /// <param name="aKeys"></param>
        /// <returns></returns>
        /// <remarks>
        /// There's not a good way to really know that these key match their file sources, however we have
        /// been getting unique ID throughout Norrilia so there is a chance that it could be overwritten.
        /// 
        /// The point is to assume that the matching key is correct.
        /// 
        /// There are technically some problems with PaveLink, we don't have a unique ID between downloads so
        /// it matches the file_name, which can be repeated daily.  That was already the problem so I won't
        /// change it now, but it is problematic as it could validate that it's carrying over data that
        /// shouldn't match on another download.
        /// </remarks>
        public override bool MergeKeys(FileSourceManager aPrevious, Collection<string> aKeys)
        {
            if (aPrevious == null)
            {
                throw new ArgumentNullException("aPrevious");
            }

            if (aKeys == null)
            {
                throw new ArgumentNullException("aKeys");
            }

            var lbResult = false;

            foreach (var loNewInfo in FileSources)
            {
                // SingleOrDefault throws if more than one direct source in aPrevious has the same
                // FriendlyName.
                var loSourceInfo = aPrevious.FileSources.SingleOrDefault(value => { return value.IsDirect && value.FriendlyName == loNewInfo.FriendlyName; });
                if (loSourceInfo == null)
                {
                    aKeys.Add(loNewInfo.ID);
                }
                else
                {
                    aKeys.Add(loSourceInfo.ID);
                    lbResult = true;
                }
            }
            return lbResult;
        }

        public override FileSourceResult RetrieveData(FileSource aSource, bool aFileRequested, CancellationToken aCancelToken)
        {
            if (aSource == null)
            {
                throw new ArgumentNullException("aSource");
            }

            // Extraction happens only when the working file is missing. AddFileSource must have
            // run first, or ReportZip is null.
            if (!File.Exists(aSource.WorkingFile))
            {
                // Looks the entry up by its path below the extract folder with case ignored. A
                // missing entry gives -1, which makes GetInputStream throw.
                var index = ReportZip.FindEntry(aSource.FullPath.Substring(Path.Combine(TempPath, "sitelink2").Length + 1), true);

                using (var inputStream = ReportZip.GetInputStream(index))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(aSource.FullPath));
                    using (var filestream = new FileStream(aSource.FullPath, FileMode.Create, FileAccess.Write))
                    {
                        inputStream.CopyTo(filestream);
                    }
                }
                aSource.Update();
            }

            // Cancellation is checked only after extraction, so a copy already started runs to the
            // end.
            if (aCancelToken.IsCancellationRequested)
            {
                return new FileSourceResult(eFileSourceResult.Cancelled, null);
            }

            if (File.Exists(aSource.WorkingFile))
            {
                return new FileSourceResult(eFileSourceResult.DownloadComplete, null);
            }

            return new FileSourceResult(eFileSourceResult.DownloadError, null);
        }

        public bool AddFileSource(Stream zipStream)
        {
            bool returnValue = false;
            try
            {
                // Closes the previous archive first, so only one zip is ever open. Sources added
                // from earlier zips stay in FileSources and are extracted before it is closed.
                if (ReportZip != null)
                {
                    foreach (FileSource source in FileSources)
                    {
                        if (!File.Exists(source.WorkingFile))
                        {
                            RetrieveData(source, true, CancellationToken.None);
                        }
                    }
                }
                ReportZip?.Close();
                ReportZip = null;

                ReportZip = new ZipFile(zipStream);

                foreach (ZipEntry item in ReportZip)
                {
                    if (!item.IsFile)
                    {
                        continue;
                    }

                    string extractPath = Path.Combine(TempPath, "sitelink2");
                    Directory.CreateDirectory(extractPath);

                    // Entry names come from the archive and can hold "..". The check below drops
                    // any entry that would resolve outside the extract folder.
                    string fullPath = Path.Combine(extractPath, item.Name);
                    if (!IsInsideFolder(extractPath, fullPath))
                    {
                        continue;
                    }

                    var value = new FileSourceUncompressed(fullPath, true);
                    mFileSources.Add(value);
                }
                returnValue = true;
            }
            catch
            {
            }

            return returnValue;
        }

        private static bool IsInsideFolder(string folder, string path)
        {
            // Adding a trailing separator makes sure a sibling such as "sitelink2x" does not pass
            // the prefix test. Case is ignored to match Windows paths.
            string basePath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }
    }
}
