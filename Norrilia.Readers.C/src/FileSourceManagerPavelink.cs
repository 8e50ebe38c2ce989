using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using LORDATIX;
using Norrilia.Readers.Pavelink;

namespace Norrilia.Readers
{
    /// <summary>
    /// Manager for sources fetched through a TdsListService; each source is saved as
    /// "&lt;trackId&gt;.tds" under the temp path and read as a TDS file.
    /// </summary>
    public class FileSourceManagerPavelink : NorriliaFileSourceManager
    {
        private readonly IDataFileReaderFactory _fileReaderFactory;
        private readonly string _tempPath;

        private readonly HttpClient _downloadClient;

        private readonly TdsListService _tdsListService;

        public FileSourceManagerPavelink(IDataFileReaderFactory dataFileReaderFactory,
                                         TdsListService tdsListService,
                                         string tempPath)
        {
            _fileReaderFactory = dataFileReaderFactory;
            _tdsListService = tdsListService;
            _tempPath = tempPath;

            var downloadMessageHandler = new HttpClientHandler();
            if (downloadMessageHandler.SupportsAutomaticDecompression)
            {
                downloadMessageHandler.AutomaticDecompression = System.Net.DecompressionMethods.Deflate | System.Net.DecompressionMethods.GZip;
            }
            // The handler configured above is never passed here, so this client uses default
            // settings and does not get the decompression flags.
            _downloadClient = new HttpClient();
        }

        protected override void Dispose(bool disposing)
        {
            _downloadClient?.Dispose();
            base.Dispose(disposing);
        }

        public override FileSourceReader CreateReader(FileSource aoSource)
        {
            // Every source is read as TDS through the factory, so the aoSource argument is not
            // used.
            return _fileReaderFactory.CreateReader(LookupTables, MappingPath, DataFileType.TDS);
        }

        /// <summary>
        /// All sources get major type 2 and minor type 1, whatever the file holds.
        /// </summary>
        public override void DetermineFileTypes()
        {
            foreach (FileSource item in FileSources)
            {
                item.MajorTypeID = 2;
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
        public override Boolean MergeKeys(FileSourceManager aPrevious, Collection<string> aKeys)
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
                // Sources are matched by FriendlyName against direct sources only. SingleOrDefault
                // throws if two direct sources share a name, so duplicate names in aPrevious are
                // not allowed.
                var loSourceInfo = aPrevious.FileSources.SingleOrDefault(value => { return value.IsDirect && value.FriendlyName == loNewInfo.FriendlyName; });
                if (loSourceInfo == null)
                {
                    // Exactly one key is appended per current source, in FileSources order. The
                    // key is the previous ID when a match exists and the source's own ID
                    // otherwise.
                    aKeys.Add(loNewInfo.ID);
                }
                else
                {
                    aKeys.Add(loSourceInfo.ID);
                    lbResult = true;
                }
            }
            // True when at least one source matched a previous one.
            return lbResult;
        }

        public override FileSourceResult RetrieveData(FileSource aSource, Boolean aFileRequested, CancellationToken aCancelToken)
        {
            // A working file already on disk counts as downloaded, and nothing is fetched again.
            if (File.Exists(aSource.WorkingFile))
            {
                return new FileSourceResult(eFileSourceResult.DownloadComplete, null);
            }

            // Get list
            var uri = GetFileUri(aSource.ID, aCancelToken).Result;
            if (aCancelToken.IsCancellationRequested)
            {
                return new FileSourceResult(eFileSourceResult.Cancelled, null);
            }
            // A null URI covers both a non-Ok list result and any exception from the list service.
            if (uri == null)
            {
                return new FileSourceResult(eFileSourceResult.DownloadError, null);
            }

            var result = DownloadFile(uri, aSource.ID, aCancelToken).Result;
            if (aCancelToken.IsCancellationRequested)
            {
                return new FileSourceResult(eFileSourceResult.Cancelled, null);
            }

            if (result)
            {
                // Update is called only after a successful download, so the source notices the new
                // file.
                aSource.Update();
                return new FileSourceResult(eFileSourceResult.DownloadComplete, null);
            }

            return new FileSourceResult(eFileSourceResult.DownloadError, null);
        }

        private async Task<Uri> GetFileUri(string trackId, CancellationToken aCancelToken)
        {
            Uri uri = null;
            try
            {
                var result = await _tdsListService.GetList(trackId, aCancelToken);

                if (result.ResultCode == TdsListResultCode.Ok)
                {
                    // Only the first file in the list is used; an empty list throws here and ends
                    // up as a null URI.
                    uri = new Uri(result.Files[0].Uri);
                }
            }
            catch
            {
            }
            return uri;
        }

        private async Task<bool> DownloadFile(Uri uri, string trackId, CancellationToken aCancelToken)
        {
            var returnValue = false;
            string targetFile = null;

            try
            {
                // This path must match the one built in SelectSources, or the download lands where
                // the source does not look.
                targetFile = Path.Combine(_tempPath, trackId + ".tds");

                // ResponseHeadersRead streams the body into the file instead of buffering it all
                // in memory. An error status code ends the download before anything is written.
                using (var response = await _downloadClient.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead, aCancelToken))
                {
                    if (!response.IsSuccessStatusCode)
                    {
                        return false;
                    }
                    using (var sourceStream = await response.Content.ReadAsStreamAsync())
                    {
                        using (var filestream = new FileStream(targetFile, FileMode.Create))
                        {
                            // The token is not passed to the copy, so cancellation after the
                            // headers arrive waits for the copy to finish.
                            await sourceStream.CopyToAsync(filestream);
                        }
                    }
                }

                returnValue = true;
            }
            catch
            {
                try
                {
                    if (targetFile != null && File.Exists(targetFile))
                    {
                        File.Delete(targetFile);
                    }
                }
                catch
                {
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Syncs FileSources with trackIds, ignoring case. Sources not in trackIds are removed and
        /// disposed, and missing IDs are added. trackIds is enumerated several times, so it must be
        /// re-enumerable.
        /// </summary>
        public void SelectSources(IEnumerable<string> trackIds)
        {
            // Walks backwards so that removing items does not shift the indexes still to be
            // visited.
            for (int i = FileSources.Count - 1; i >= 0; i--)
            {
                FileSource source = FileSources[i];

                if (!trackIds.Any(item => string.Equals(item, source.ID, StringComparison.OrdinalIgnoreCase)))
                {
                    mFileSources.Remove(source);
                    source.Dispose();
                }
            }

            foreach (string track in trackIds)
            {
                if (!FileSources.Any(item => string.Equals(track, item.ID, StringComparison.OrdinalIgnoreCase)))
                {
                    // The track ID becomes the source ID, and its file path matches the download
                    // target in DownloadFile.
                    var value = new FileSourceUncompressed(Path.Combine(_tempPath, track + ".tds"), true, track);
                    mFileSources.Add(value);
                }
            }
        }
    }
}
