using System.Collections.ObjectModel;

namespace Norrilia.Readers.Pavelink
{
    /// <summary>
    /// Outcome of a TDS listing; Unknown is zero so an unset value reads as unknown.
    /// </summary>
    public enum TdsListResultCode
    {
        Unknown = 0,
        Ok,
        BadRequest,
        Unauthorized,
        Forbidden,
        NotFound,
        ServerError,
        Canceled,
        Timeout
    }

    /// <summary>
    /// Result of a TDS listing; exactly one of Files and Errors carries data, and the other is set
    /// to an empty value.
    /// </summary>
    public class TdsListResult
    {
        public TdsListResultCode ResultCode { get; }

        public Collection<TdsDownloadModel> Files { get; }

        public RequestErrorModel Errors { get; }

        /// <summary>
        /// Used whenever no error body was read, including after exceptions.
        /// </summary>
        public TdsListResult(TdsListResultCode resultCode, Collection<TdsDownloadModel> files)
        {
            ResultCode = resultCode;
            Files = files;
            //Set to empty list. It will return empty object otherwise, causing this result to be serialized as {}.
            Errors = new RequestErrorModel();
        }

        /// <summary>
        /// Used when the server returned a non-success status with an error body.
        /// </summary>
        public TdsListResult(TdsListResultCode resultCode, RequestErrorModel errors)
        {
            ResultCode = resultCode;
            Errors = errors;
            //Set to empty list. It will return empty object otherwise, causing this result to be serialized as {}.
            Files = new Collection<TdsDownloadModel>();
        }
    }
}
