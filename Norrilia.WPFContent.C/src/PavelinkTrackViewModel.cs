/*
 * Wraps one Pavelink track model as a checkable list row: the identifier, reference and start/stop
 * times are read from the wrapped model, while the checked state lives only here.
 */
using LORDATIX;
using Norrilia.Readers.Pavelink;

namespace Norrilia.WPFContent
{
    /// <summary>
    /// One Pavelink track in the download list; checked tracks are downloaded.
    /// </summary>
    public class PavelinkTrackViewModel : ObservableObject
    {
        private bool _isChecked;

        public TrackModel Track { get; }

        /// <summary>
        /// These pass-through properties read the model on every get and raise no change
        /// notification of their own.
        /// </summary>
        public string TrackUuid => Track.TrackUuid;

        public string Reference => Track.Reference;

        public System.DateTimeOffset StartDate => Track.StartDate;

        public System.DateTimeOffset StopDate => Track.StopDate;

        public bool IsChecked
        {
            get => _isChecked;
            set => SetProperty(ref _isChecked, value);
        }

        public PavelinkTrackViewModel(TrackModel track)
        {
            Track = track;
        }
    }
}
