/*
 * Drives the panel that links a project to a Sitelink2 server. The user authorizes through the
 * shared API client, which returns the site list. The user then picks a site, a date range and a
 * coordinate system and downloads a long-term report as a zip stream, which the source manager
 * takes and the project imports. One CancellationTokenSource field doubles as the busy flag: it is
 * set while Authorize or Download runs, and its setter re-queries all three commands and
 * recomputes CanEdit. Selections are written to the server model when a download starts, so the
 * constructor can restore them next time.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using LORDATIX.GeoFramework;
using LORDATIX.UI.Win;
using Norrilia.Common;
using Norrilia.Languages;
using Norrilia.Readers;
using Norrilia.Readers.Sitelink2Api;
using static Norrilia.Readers.Sitelink2Api.Client;

namespace Norrilia.WPFContent
{
    public class Sitelink2ServerVM : ObservableRecipient, IRecipient<StatusMessage>, IDisposable
    {
        bool disposedValue;
        /// <summary>
        /// Non-null only while an authorization or download is running; CanCancel, CanDownload and
        /// RefreshEditState all read it as the busy flag.
        /// </summary>
        CancellationTokenSource _cancelSource;
        private Sitelink2Server ServerModel { get; }
        private Client ApiClient { get; }
        private FileSourceManagerSitelink2Server SourceManager { get; }
        private Project CurrentProject { get; }
        private Action<FileImportResultCollection> DownloadFinishedCallback { get; }
        private CancellationTokenSource CancelSource
        {
            get => _cancelSource;
            // The old source is disposed only when the property is cleared to null; any assignment
            // then re-queries every command and recomputes CanEdit.
            set
            {
                if (value == null && _cancelSource != null)
                {
                    _cancelSource.Dispose();
                }
                _cancelSource = value;

                AuthorizeCommand.NotifyCanExecuteChanged();
                CancelCommand.NotifyCanExecuteChanged();
                DownloadCommand.NotifyCanExecuteChanged();

                RefreshEditState();
            }
        }
        /// <summary>
        /// Entry 0 is always "Automatically detect" with a null Value, which the constructor uses
        /// as the fallback selection.
        /// </summary>
        public Collection<ListItem<SpatialReferenceSystem>> CoordinateSystems { get; }

        ListItem<SpatialReferenceSystem> _selectedCoordinateSystem;
        public ListItem<SpatialReferenceSystem> SelectedCoordinateSystem
        {
            get => _selectedCoordinateSystem;
            set => SetProperty(ref _selectedCoordinateSystem, value);
        }

        Collection<ListItem<Site>> _sites;
        public Collection<ListItem<Site>> Sites
        {
            get => _sites;
            set => SetProperty(ref _sites, value);
        }

        ListItem<Site> _selectedSite;
        public ListItem<Site> SelectedSite
        {
            get => _selectedSite;
            set
            {
                if (SetProperty(ref _selectedSite, value))
                {
                    if(value != null)
                    {
                        // Null-conditional because the constructor sets SelectedSite, StartDate
                        // and StopDate before the commands exist.
                        DownloadCommand?.NotifyCanExecuteChanged();
                    }
                }
            }
        }

        DateTime _startDate;
        public DateTime StartDate
        {
            get => _startDate;
            set
            {
                if (SetProperty(ref _startDate, value))
                {
                    DownloadCommand?.NotifyCanExecuteChanged();
                }
            }
        }

        DateTime _stopDate;
        public DateTime StopDate
        {
            get => _stopDate;
            set
            {
                if (SetProperty(ref _stopDate, value))
                {
                    DownloadCommand?.NotifyCanExecuteChanged();
                }
            }
        }
        string _status;
        public string Status
        {
            get => _status;
            set => SetProperty(ref _status, value);
        }
        bool _isAuthorizing;
        public bool IsAuthorizing
        {
            get => _isAuthorizing;
            set
            {
                // CanAuthorize reads IsAuthorizing, so the authorize button must be re-queried
                // whenever it flips.
                if (SetProperty(ref _isAuthorizing, value))
                {
                    AuthorizeCommand.NotifyCanExecuteChanged();
                }
            }
        }
        bool _isAuthorized;
        public bool IsAuthorized
        {
            get => _isAuthorized;
            set
            {
                // CanEdit depends on IsAuthorized, so it is recomputed on every change.
                if (SetProperty(ref _isAuthorized, value))
                {
                    RefreshEditState();
                }
            }
        }
        bool _canEdit;
        public bool CanEdit
        {
            get => _canEdit;
            set => SetProperty(ref _canEdit, value);
        }

        public RelayCommand AuthorizeCommand { get; set; }

        /// <summary>
        /// Runs from AuthorizeCommand. It fetches the site list with a fresh token and decides the
        /// outcome from ApiClient.IsAuthorized rather than from the returned list. The status shown
        /// at the end is whatever the client reported.
        /// </summary>
        async void Authorize()
        {
            IsAuthorizing = true;
            // Assigning the source enables Cancel and disables Download and editing for the
            // duration of the call.
            CancelSource = new CancellationTokenSource();

            Status = "Waiting for authorization...";

            var sites = await ApiClient.GetSiteList(CancelSource.Token);
            if (ApiClient.IsAuthorized)
            {
                IsAuthorized = true;
                // A cancel during the call still counts as authorized but keeps the previous site
                // list instead of applying the new one.
                if (CancelSource.IsCancellationRequested == false)
                {
                    ServerModel.Sites = sites;
                    LoadSites(sites);
                }
            }
            else
            {
                IsAuthorized = false;
            }

            // Clearing the source disposes it and re-enables the commands; this happens before
            // IsAuthorizing is reset.
            CancelSource = null;
            Status = ApiClient.StatusMessage;
            IsAuthorizing = false;
        }
        bool CanAuthorize()
        {
            return IsAuthorizing == false && ApiClient.IsAuthorized == false;
        }

        public RelayCommand CancelCommand { get; set; }

        void Cancel()
        {
            // While authorizing, the client is also told to abandon its own authorization wait,
            // since the token alone may not end it.
            Status = Strings.Canceling;
            if (IsAuthorizing)
            {
                CancelSource.Cancel();
                ApiClient.CancelAuthorization();
            }
            else
            {
                CancelSource.Cancel();
            }
        }
        bool CanCancel()
        {
            return CancelSource != null;
        }

        public RelayCommand DownloadCommand { get; set; }

        /// <summary>
        /// Runs from DownloadCommand. It first stores the chosen server, site, dates, timezone and
        /// access token in the models, builds report settings, then fetches the zip through
        /// GetReport. A non-null stream is imported on a worker thread, and the results go to the
        /// callback.
        /// </summary>
        async void Download()
        {
            Status = "Waiting for server...";
            CancelSource = new CancellationTokenSource();

            CurrentProject.ServerKey.SetValue(ServerModel.Key);

            var selectedSiteValue = SelectedSite.Value;
            ServerModel.SiteID.SetValue(selectedSiteValue.identifier);
            ServerModel.StartDate.SetValue(StartDate);
            ServerModel.StopDate.SetValue(StopDate);
            ServerModel.Timezone.SetValue(selectedSiteValue.Timezone);

            // The model keeps its own copy of the current access token for later use of this
            // server.
            ServerModel.Token = ApiClient.CopyAccessToken();

            var initParameters = new FileInitialization();
            // A null Value means "Automatically detect", which leaves PrimarySRS at the
            // FileInitialization default.
            if(SelectedCoordinateSystem.Value != null)
            {
                initParameters.PrimarySRS = SelectedCoordinateSystem.Value;
            }

            var reportFactory = new TdsReportTraitsFactory("Norrilia " + Norrilia.Common.Utils.ProductVersion());
            // The timezone read here is the site's timezone stored just above.
            var reportConfig = reportFactory.CreateTraits(CurrentProject.ProjectName.GetValue(), selectedSiteValue.identifier, StartDate, StopDate, ServerModel.Timezone.GetValue());

            var zipStream = await GetReport(selectedSiteValue.identifier, reportConfig, CancelSource.Token);
            // GetReport returns null when any stage fails; the client's status text is preferred
            // over the generic message when it has one.
            if (zipStream == null)
            {
                if (string.IsNullOrEmpty(ApiClient.StatusMessage))
                {
                    Status = "Failed to get data from server.";
                }
                else
                {
                    Status = ApiClient.StatusMessage;
                }
            }
            else if (SourceManager.AddFileSource(zipStream))
            {
                // The import runs off the UI thread with the same token, so Cancel can stop it
                // part way.
                var downloadedResults = await Task.Run(() => CurrentProject.AddFiles(SourceManager, initParameters, CancelSource.Token));
                DownloadFinishedCallback?.Invoke(downloadedResults);
                if (CancelSource.IsCancellationRequested)
                {
                    // The loop walks backwards so removing entry i does not shift the indices
                    // still to be checked. Example: results [Ok, Canceled, Canceled] remove file
                    // 2, then file 1. Result index i is used as the file index in SourceManager.
                    for (var i = downloadedResults.Count - 1; i >= 0; --i)
                    {
                        if(downloadedResults[i].Result == eFileImportResult.Canceled)
                        {
                            SourceManager.RemoveFile(i);
                        }
                    }
                }    
                Status = "";
            }
            else
            {
                Status = "Unknown error.";
            }


            CancelSource = null;
        }
        /// <summary>
        /// Equal start and stop dates are allowed; an operation in progress always disables
        /// downloading.
        /// </summary>
        bool CanDownload()
        {
            return SelectedSite != null &&
                StopDate >= StartDate &&
                SelectedCoordinateSystem != null &&
                CancelSource == null;
        }

        /// <summary>
        /// Order matters. Sites and dates are loaded before the commands exist, the commands are
        /// created before IsAuthorized is set because that setter reaches RefreshEditState, and
        /// activation comes last.
        /// </summary>
        public Sitelink2ServerVM(Project project, Sitelink2Server serverModel, Client apiClient, FileSourceManagerSitelink2Server sourceManger, Action<FileImportResultCollection> downloadFinishedCallback)
        {
            CurrentProject = project;
            ApiClient = apiClient;
            ServerModel = serverModel;
            SourceManager = sourceManger;

            LoadSites(serverModel.Sites);
            if (Sites != null)
            {
                // Restores the site saved by the last download; if that id is not in the list, the
                // first site is taken.
                SelectedSite = Sites.SingleOrDefault(item => item.Value.identifier == serverModel.SiteID.GetValue());
                if (SelectedSite == null)
                {
                    SelectedSite = Sites.FirstOrDefault();
                }
            }

            StartDate = ServerModel.StartDate.GetValue();
            StopDate = ServerModel.StopDate.GetValue();

            CoordinateSystems = new Collection<ListItem<SpatialReferenceSystem>>();
            LoadCoordinateSystems();
            if (ServerModel.SpatialReference != null)
            {
                // The null "Automatically detect" entry is skipped. Matches is called with false
                // for every other entry against the saved spatial reference.
                SelectedCoordinateSystem = CoordinateSystems.SingleOrDefault(item => item.Value != null ? ServerModel.SpatialReference.Matches(item.Value, false) : false);
            }
            if (SelectedCoordinateSystem == null)
            {
                SelectedCoordinateSystem = CoordinateSystems[0];
            }

            DownloadFinishedCallback = downloadFinishedCallback;

            AuthorizeCommand = new RelayCommand(Authorize, CanAuthorize);
            CancelCommand = new RelayCommand(Cancel, CanCancel);
            DownloadCommand = new RelayCommand(Download, CanDownload);

            // Assigning this triggers RefreshEditState, so CanEdit reflects the client's state
            // from the start.
            IsAuthorized = apiClient.IsAuthorized;

            // Activating an ObservableRecipient registers its IRecipient handlers, so
            // StatusMessage broadcasts start arriving in Receive.
            IsActive = true;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Deactivating unregisters from the messenger before the cancel source, source
                    // manager and API client given to the constructor are disposed.
                    IsActive = false;
                    CancelSource?.Dispose();
                    SourceManager?.Dispose();
                    ApiClient?.Dispose();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        public void Receive(StatusMessage message)
        {
            Status = message.Message;
        }
        void AddToCoordinateSystems(SpatialReferenceSystem spatialReference, string group)
        {
            ListItem<SpatialReferenceSystem> item = new ListItem<SpatialReferenceSystem>(spatialReference.FriendlyShortName, spatialReference);
            item.Group = group;
            CoordinateSystems.Add(item);
        }
        /// <summary>
        /// Chains four client calls: submit a "longterms" report, wait for the job if it is not yet
        /// finished, resolve the zip file key on success, then download it. A null job, a failed
        /// job or an empty key makes every later stage skip, so the result is null. Status is
        /// updated before each stage.
        /// </summary>
        async Task<Stream> GetReport(string siteId, TdsReportTraits reportConfig, CancellationToken cancelToken)
        {
            var fileKey = "";
            Stream result = null;
            Status = "Requesting data from server...";
            var job = await ApiClient.SubmitReport(siteId, "longterms", reportConfig, cancelToken);
            if (job != null)
            {
                if (job.IsFinished == false)
                {
                    Status = "Server is collecting data...";
                    job = await ApiClient.WaitForReportJobToComplete(siteId, "longterms", job.Id, cancelToken);
                }
            }
            if (job != null)
            {
                if (job.IsSuccess)
                {
                    fileKey = await ApiClient.GetFileKey(siteId, job.results.zip, cancelToken);
                }
            }
            if (string.IsNullOrEmpty(fileKey) == false)
            {
                Status = "Downloading data...";
                result = await ApiClient.DownloadReportFile(fileKey, cancelToken);
            }
            return result;
        }
        void LoadCoordinateSystems()
        {
            // Added first with a null value so that index 0 is always the automatic choice.
            CoordinateSystems.Add(new ListItem<SpatialReferenceSystem>("Automatically detect", null) {Group = Strings.Misc });

            AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc);
            AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc);

            foreach (var SRS in KnownSpatialReferences.AustraliaZones)
            {
                AddToCoordinateSystems(SRS, Strings.LocationAustralia);
            }
            foreach (var SRS in KnownSpatialReferences.MinnesotaZones)
            {
                AddToCoordinateSystems(SRS, Strings.LocationMN);
            }
            foreach (var SRS in KnownSpatialReferences.OregonZones)
            {
                AddToCoordinateSystems(SRS, Strings.LocationOregonCRS);
            }
            foreach (var SRS in KnownSpatialReferences.StatePlaneZones)
            {
                AddToCoordinateSystems(SRS, Strings.LocationStatePlane);
            }
            foreach (var SRS in KnownSpatialReferences.UTMZones)
            {
                AddToCoordinateSystems(SRS, Strings.LocationUTM);
            }
        } 
        /// <summary>
        /// A null list leaves Sites and the selection untouched.
        /// </summary>
        void LoadSites(List<Site> sites)
        {
            if (sites == null)
            {
                return;
            }

            var newSites = new Collection<ListItem<Site>>();
            foreach (var site in sites)
            {
                // Builds the display name from the site name and the first 12 characters of its
                // identifier. Example: "North" with identifier "abcdefghijklmnop" gives "North
                // (abcdefghijkl)".
                var nickName = site.name + " (" + site.identifier.Substring(0, 12) + ")";
                newSites.Add(new ListItem<Site>(nickName, site));
            }

            ListItem<Site> newSelectedSite = null;
            if(SelectedSite != null)
            {
                var oldSiteID = SelectedSite.Value.identifier;
                // When something was selected, the new selection is looked up by the id stored in
                // ServerModel.SiteID; with no match, the first site is used.
                newSelectedSite = newSites.SingleOrDefault(item => item.Value.identifier == ServerModel.SiteID.GetValue());
            }

            Sites = newSites;
            if (newSelectedSite == null)
            {
                SelectedSite = Sites.FirstOrDefault();
            }
            else
            {
                SelectedSite = newSelectedSite;
            }
        }
        void RefreshEditState()
        {
            // Editing is allowed only when authorized and no operation is running.
            CanEdit = IsAuthorized && CancelSource == null;
        }
    }
}
