/*
 * A view model that takes credentials and a date window, lists the remote tracks in that window,
 * and imports the tracks the user ticks into the current project in a chosen coordinate system.
 * FindTracks and Download each set a new CancellationTokenSource through CancelSource at the start
 * and clear it at the end. That property gates all three commands: while it is set, finding and
 * downloading are disabled and only Cancel is enabled. Both operations write the entered values
 * back to the server model and share one API client, which is built when first needed and dropped
 * whenever the client id or secret changes. Status text comes from date validation, list result
 * codes and StatusMessage broadcasts.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Security;
using System.Threading;
using System.Threading.Tasks;
using LORDATIX;
using LORDATIX.Collections;
using LORDATIX.GeoFramework;
using LORDATIX.UI.Win;
using Norrilia.Common;
using Norrilia.Languages;
using Norrilia.Readers;
using Norrilia.Readers.Pavelink;

namespace Norrilia.WPFContent
{
	public class PavelinkViewModel : ObservableRecipient, IRecipient<StatusMessage>, IDisposable
	{
		private bool disposedValue;
		/// <summary>
		/// Built from ClientId and a copy of ClientSecret when first needed, and set to null on any
		/// credential change so the next find or download builds a new client with the new values.
		/// </summary>
		private Client _apiClient;
		private readonly PavelinkModel _serverModel;
		private readonly ClientFactory _clientFactory;
		private readonly Project _currentProject;
		private readonly Action<FileImportResultCollection> _downloadFinishedCallback;
		private readonly FileSourceManagerPavelinkFactory _sourceManagerFactory;
		/// <summary>
		/// Inclusive day count from StartDate to StopDate, kept by CalculateDateRange;
		/// CanFindTracks allows at most 31.
		/// </summary>
		private int _dateRange;
		private string _clientId;
		private SecureString _clientSecret;
		private ListItem<SpatialReferenceSystem> _selectedCoordinateSystem;
		private DateTime _startDate;
		private DateTime _stopDate;
		private string _status;
		private CancellationTokenSource _cancelSource;

		public string ClientId
		{
			get => _clientId;
			set
			{
				// SetProperty returns true only when the value really changed, so setting the same
				// id keeps the existing client.
				if (SetProperty(ref _clientId, value))
				{
					_apiClient?.Dispose();
					_apiClient = null;
					FindTracksCommand?.NotifyCanExecuteChanged(); // Has "?" since it can't be bound when "FindTracksCommand" is created.
				}
			}
		}

		public SecureString ClientSecret
		{
			// The getter is private, so a view can set the secret but cannot read it back through
			// a binding.
			private get => _clientSecret;
			set
			{
				// There is no change check here: every assignment disposes the previous secret and
				// the client, so the view model owns the SecureString it is given.
				_clientSecret?.Dispose();
				_clientSecret = value;
				_apiClient?.Dispose();
				_apiClient = null;
				FindTracksCommand?.NotifyCanExecuteChanged(); // Has "?" since it can't be bound when "FindTracksCommand" is created.
			}
		}

		public Collection<ListItem<SpatialReferenceSystem>> CoordinateSystems { get; }

		public ObservableItemCollection<PavelinkTrackViewModel> Selections { get; }

		public ListItem<SpatialReferenceSystem> SelectedCoordinateSystem
		{
			get => _selectedCoordinateSystem;
			set => SetProperty(ref _selectedCoordinateSystem, value);
		}

		public DateTime StartDate
		{
			get => _startDate;
			set
			{
				if (SetProperty(ref _startDate, value))
				{
					CalculateDateRange();
					FindTracksCommand?.NotifyCanExecuteChanged(); // Has "?" since it can't be bound when "FindTracksCommand" is created.
				}
			}
		}

		public DateTime StopDate
		{
			get => _stopDate;
			set
			{
				if (SetProperty(ref _stopDate, value))
				{
					CalculateDateRange();
					FindTracksCommand?.NotifyCanExecuteChanged(); // Has "?" since it can't be bound when "FindTracksCommand" is created.
				}
			}
		}

		public string Status
		{
			get => _status;
			set => SetProperty(ref _status, value);
		}

		private CancellationTokenSource CancelSource
		{
			get => _cancelSource;
			set
			{
				// Only clearing disposes the old source. Each assignment re-evaluates all three
				// commands, and FindTracksCommand is used without "?", so this must not be set
				// before the constructor creates the commands.
				if (value == null && _cancelSource != null)
				{
					_cancelSource.Dispose();
				}
				_cancelSource = value;
				FindTracksCommand.NotifyCanExecuteChanged();
				DownloadCommand.NotifyCanExecuteChanged();
				CancelCommand.NotifyCanExecuteChanged();
			}
		}

		public RelayCommand FindTracksCommand { get; }

		private async void FindTracks()
		{
			CancelSource = new CancellationTokenSource();
			Status = "Finding data...";
			_serverModel.ClientId.SetValue(ClientId);
			_serverModel.StartDate.SetValue(StartDate);
			_serverModel.StopDate.SetValue(StopDate);
			if (_apiClient == null)
			{
				// Copy gives the factory its own SecureString, separate from the one the
				// ClientSecret setter later disposes.
				_apiClient = _clientFactory.CreateClient(ClientId, ClientSecret.Copy());
			}
			var trackList = new TrackListService(_apiClient);
			var fromUtc = StartDate;
			// For a midnight StopDate on day D this gives the last tick of day D, so the stop day
			// is included in the query.
			var toUtc = StopDate.AddDays(1).AddTicks(-1);
			var listResult = await trackList.GetList(fromUtc, toUtc, CancelSource.Token);
			UpdateStatus(listResult.ResultCode);
			// Walking backwards keeps RemoveAt from shifting entries not yet visited. Only tracks
			// missing from the new list are dropped, so the view models and check states of tracks
			// still present survive.
			for (int i = Selections.Count - 1; i >= 0; i--)
			{
				var selection = Selections[i];
				if (listResult.Tracks.None(item => item.TrackUuid == selection.TrackUuid))
				{
					Selections.RemoveAt(i);
				}
			}
			foreach (var track in listResult.Tracks)
			{
				// A track that is already listed is found here and not added again, so Selections
				// holds at most one entry per uuid, which SingleOrDefault needs.
				var existing = Selections.SingleOrDefault(item => item.TrackUuid == track.TrackUuid);
				if (existing == null)
				{
					existing = new PavelinkTrackViewModel(track);
					Selections.Add(existing);
				}
			}
			CancelSource = null;
		}

		private bool CanFindTracks()
		{
			// Requires the view model to be idle, a non-blank id, a non-empty secret and a range
			// of 1 to 31 days; ordered dates make the range at least 1.
			if (CancelSource == null
				&& !string.IsNullOrWhiteSpace(ClientId)
				&& ClientSecret?.Length > 0
				&& StopDate >= StartDate
				&& _dateRange <= 31)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		public RelayCommand DownloadCommand { get; }

		private async void Download()
		{
			CancelSource = new CancellationTokenSource();
			Status = "Downloading data...";
			_currentProject.ServerKey.SetValue(_serverModel.Key);
			_serverModel.ClientId.SetValue(ClientId);
			_serverModel.StartDate.SetValue(StartDate);
			_serverModel.StopDate.SetValue(StopDate);
			FileInitialization importParameters = new FileInitialization();
			// The "Automatically detect" entry has a null Value, so PrimarySRS is left unset for
			// it.
			if (SelectedCoordinateSystem.Value != null)
			{
				importParameters.PrimarySRS = SelectedCoordinateSystem.Value;
			}
			// A lazy query over the checked tracks.
			var trackUuids = Selections.Where(selection => selection.IsChecked).Select(selection => selection.TrackUuid);
			if (_apiClient == null)
			{
				_apiClient = _clientFactory.CreateClient(ClientId, ClientSecret.Copy());
			}
			var sourceManager = _sourceManagerFactory.Create(_apiClient);
			sourceManager.SelectSources(trackUuids);
			// AddFiles runs on a thread-pool thread so the UI stays responsive, and the token lets
			// Cancel stop it.
			var result = await Task.Run(() => _currentProject.AddFiles(sourceManager, importParameters, CancelSource.Token));
			// The callback receives the full result, including canceled entries, before they are
			// removed below.
			_downloadFinishedCallback?.Invoke(result);
			if (CancelSource.IsCancellationRequested)
			{
				// After a cancel, entries reported as Canceled are removed from the source manager
				// at the same index; walking backwards keeps the lower indices valid.
				for (int i = result.Count - 1; i >= 0; i--)
				{
					if (result[i].Result == eFileImportResult.Canceled)
					{
						sourceManager.RemoveFile(i);
					}
				}
			}
			CancelSource = null;
			Status = "";
		}

		private bool CanDownload()
		{
			// Download needs the view model to be idle, at least one checked track and ordered
			// dates; it does not check credentials or the 31-day limit.
			if (CancelSource == null)
			{
				if (Selections.Any(item => item.IsChecked))
				{
					if (StopDate >= StartDate)
					{
						return true;
					}
				}
			}
			return false;
		}

		public RelayCommand CancelCommand { get; }

		private void Cancel()
		{
			// This only requests cancellation. CancelSource stays set, so Cancel stays enabled
			// until the running operation clears it.
			Status = Strings.Canceling;
			CancelSource?.Cancel();
		}

		private bool CanCancel()
		{
			return CancelSource != null;
		}

		public PavelinkViewModel(PavelinkModel serverModel, ClientFactory clientFactory, FileSourceManagerPavelinkFactory sourceManagerFactory, Project project, Action<FileImportResultCollection> downloadFinishedCallback)
		{
			_serverModel = serverModel;
			_clientFactory = clientFactory;
			_sourceManagerFactory = sourceManagerFactory;
			_currentProject = project;
			_downloadFinishedCallback = downloadFinishedCallback;
			// These setters run before the commands exist, hence the "?" on FindTracksCommand
			// inside them; the date setters also call CalculateDateRange, which sets Status.
			ClientId = _serverModel.ClientId.GetValue();
			StartDate = _serverModel.StartDate.GetValue();
			StopDate = _serverModel.StopDate.GetValue();
			CoordinateSystems = new Collection<ListItem<SpatialReferenceSystem>>();
			LoadCoordinateSystems();
			if (_serverModel.SpatialReference != null)
			{
				// Preselects the entry that matches the saved spatial reference; the null check
				// skips the auto-detect entry.
				SelectedCoordinateSystem = CoordinateSystems.SingleOrDefault(item => item.Value != null && _serverModel.SpatialReference.Matches(item.Value, false));
			}
			if (SelectedCoordinateSystem == null)
			{
				// Falls back to index 0, the "Automatically detect" entry that
				// LoadCoordinateSystems adds first.
				SelectedCoordinateSystem = CoordinateSystems[0];
			}
			Selections = new ObservableItemCollection<PavelinkTrackViewModel>();
			Selections.ItemPropertyChanged += Selections_ItemPropertyChanged;
			FindTracksCommand = new RelayCommand(FindTracks, CanFindTracks);
			DownloadCommand = new RelayCommand(Download, CanDownload);
			CancelCommand = new RelayCommand(Cancel, CanCancel);
			// Setting IsActive registers this recipient with the messenger so Receive gets
			// StatusMessage; Dispose sets it back to false.
			IsActive = true;
		}

		private void Selections_ItemPropertyChanged(PavelinkTrackViewModel sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			// Checking or unchecking a track can change whether Download is allowed.
			if (e.PropertyName == nameof(PavelinkTrackViewModel.IsChecked))
			{
				DownloadCommand?.NotifyCanExecuteChanged();
			}
		}

		protected virtual void Dispose(bool disposing)
		{
			if (!disposedValue)
			{
				if (disposing)
				{
					IsActive = false;
					CancelSource?.Dispose();
					_apiClient?.Dispose();
				}
				disposedValue = true;
			}
		}

		public void Dispose()
		{
			Dispose(disposing: true);
			GC.SuppressFinalize(this);
		}

		public void Receive(StatusMessage message)
		{
			Status = message.Message;
		}

		private void AddToCoordinateSystems(SpatialReferenceSystem spatialReference, string group)
		{
			var item = new ListItem<SpatialReferenceSystem>(spatialReference.FriendlyShortName, spatialReference);
			item.Group = group;
			CoordinateSystems.Add(item);
		}

		private void CalculateDateRange()
		{
			var range = StopDate - StartDate;
			// TimeSpan.Days truncates, so a StartDate on day 1 and a StopDate on day 31 at the
			// same time give Days = 30 and a range of 31, which passes; day 32 gives 32, which
			// fails; a StopDate before StartDate gives 0 or less.
			_dateRange = range.Days + 1;
			if (_dateRange < 1 || _dateRange > 31)
			{
				Status = "Date range must be between 1 and 31 days.";
			}
			else
			{
				Status = "";
			}
		}

		private void LoadCoordinateSystems()
		{
			// The null value marks automatic detection, and the constructor's fallback relies on
			// this being the first entry.
			CoordinateSystems.Add(new ListItem<SpatialReferenceSystem>("Automatically detect", null) { Group = Strings.Misc });
			AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc);
			AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc);
			foreach (var zone in KnownSpatialReferences.AustraliaZones)
			{
				AddToCoordinateSystems(zone, Strings.LocationAustralia);
			}
			foreach (var zone in KnownSpatialReferences.MinnesotaZones)
			{
				AddToCoordinateSystems(zone, Strings.LocationMN);
			}
			foreach (var zone in KnownSpatialReferences.OregonZones)
			{
				AddToCoordinateSystems(zone, Strings.LocationOregonCRS);
			}
			foreach (var zone in KnownSpatialReferences.StatePlaneZones)
			{
				AddToCoordinateSystems(zone, Strings.LocationStatePlane);
			}
			foreach (var zone in KnownSpatialReferences.UTMZones)
			{
				AddToCoordinateSystems(zone, Strings.LocationUTM);
			}
		}

		private void UpdateStatus(TrackListResultCode code)
		{
			// Ok and Unknown both clear Status, and default covers any code not listed.
			switch (code)
			{
				case TrackListResultCode.Ok:
					Status = "";
					break;
				case TrackListResultCode.Unauthorized:
					Status = "Verify credentials.";
					break;
				case TrackListResultCode.Canceled:
					Status = "Canceled.";
					break;
				case TrackListResultCode.UnauthorizedException:
					Status = "Could not sign in. Check credentials.";
					break;
				case TrackListResultCode.Forbidden:
					Status = "These credentials do not have access to PMTP data.";
					break;
				case TrackListResultCode.Unknown:
					Status = "";
					break;
				case TrackListResultCode.ServerError:
					Status = "Server error. Try again later or contact Topcon.";
					break;
				case TrackListResultCode.Timeout:
					Status = "Timeout.";
					break;
				default:
					Status = "Unknown error."; // Should not happen.
					break;
			}
		}
	}
}
