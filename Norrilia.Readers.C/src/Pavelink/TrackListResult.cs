using System.Collections.ObjectModel;

namespace Norrilia.Readers.Pavelink
{
    /// <summary>
    /// Outcome of a track listing; Unknown is zero so an unset value reads as unknown.
    /// </summary>
    public enum TrackListResultCode
    {
        Unknown = 0,
        Ok,
        BadRequest,
        Unauthorized,
        Forbidden,
        NotFound,
        ServerError,
        Canceled,
        Timeout,
        // A sign-in that failed with an exception.
        UnauthorizedException = 200
    }

    /// <summary>
    /// Result of a track listing; exactly one of Tracks and Errors carries data, and the other is
    /// set to an empty value.
    /// </summary>
    public class TrackListResult
    {
        public TrackListResultCode ResultCode { get; }

        public Collection<TrackModel> Tracks { get; }

        public RequestErrorModel Errors { get; }

        /// <summary>
        /// Used whenever no error body was read; TrackListService passes an empty collection rather
        /// than null.
        /// </summary>
        public TrackListResult(TrackListResultCode resultCode, Collection<TrackModel> tracks)
        {
            ResultCode = resultCode;
            Tracks = tracks;
            //Set to empty list. It will return empty object otherwise, causing this result to be serialized as {}.
            Errors = new RequestErrorModel();
        }

        /// <summary>
        /// Used when the server returned a non-success status with an error body.
        /// </summary>
        public TrackListResult(TrackListResultCode resultCode, RequestErrorModel errors)
        {
            ResultCode = resultCode;
            Errors = errors;
            //Set to empty list. It will return empty object otherwise, causing this result to be serialized as {}.
            Tracks = new Collection<TrackModel>();
        }
    }
}
