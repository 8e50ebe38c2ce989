using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;

namespace LORDATIX
{
	/// <summary>Outcome of retrieving a file source. Callers name one outcome under several spellings;
	/// spellings of one outcome share one value.</summary>
	public enum eFileSourceResult
	{
		Success = 0,
		Succeeded = Success,
		Complete = Success,
		Completed = Success,
		DataRetrievalSuccess = Success,
		DownloadComplete = Success,
		Available = Success,
		Failed = 1,
		Fail = Failed,
		Failure = Failed,
		Error = Failed,
		DownloadError = Failed,
		Cancelled = 2,
		Canceled = Cancelled,
		Cancel = Cancelled,
		Missing = 3,
		NotExisting = Missing,
		Empty = 4,
		Ignore = 5,
		Deactivated = 6
	}

	/// <summary>Event handler with a typed sender.</summary>
	public delegate void GenericEventHandler<TSender, TArgs>(TSender sender, TArgs e);

	/// <summary>Property change notification with a typed sender.</summary>
	public interface ITypedNotifyPropertyChanged<T>
	{
		event GenericEventHandler<T, PropertyChangedEventArgs> PropertyChanged;
	}

	/// <summary>An exception whose message was cleaned of private details; keeps the original's type and stack.</summary>
	[Serializable]
	public class CleanedException : Exception
	{
		public CleanedException(Exception original, string message, Exception inner) : base(message, inner)
		{
			this.OriginalType = original?.GetType().FullName ?? string.Empty;
			this.OriginalStackTrace = original?.StackTrace;
			if (original != null) this.HResult = original.HResult;
		}

		public string OriginalType { get; }

		public string OriginalStackTrace { get; }

		public override string StackTrace => this.OriginalStackTrace ?? base.StackTrace;

		public override string ToString() => this.OriginalType + ": " + this.Message + Environment.NewLine + this.StackTrace;
	}

	/// <summary>File and string helpers.</summary>
	public static class Utility
	{
		/// <summary>Length of a file in bytes; 0 for an empty path or a missing file.</summary>
		public static long GetFileSize(string asFile)
		{
			if (string.IsNullOrEmpty(asFile) || !File.Exists(asFile)) return 0L;
			return new FileInfo(asFile).Length;
		}

		/// <summary>Deletes a file if it exists; an empty path does nothing.</summary>
		public static void DeleteFile(string asFile)
		{
			if (!string.IsNullOrEmpty(asFile) && File.Exists(asFile)) File.Delete(asFile);
		}

		/// <summary>Deletes a folder with its contents if it exists; an empty path does nothing.</summary>
		public static void DeleteDirectory(string asFolder)
		{
			if (!string.IsNullOrEmpty(asFolder) && Directory.Exists(asFolder)) Directory.Delete(asFolder, true);
		}

		/// <summary>Creates a new empty file with a unique name in the folder and returns its path.</summary>
		public static string GetTempFileName(string asFolder)
		{
			if (string.IsNullOrEmpty(asFolder)) return Path.GetTempFileName();
			Directory.CreateDirectory(asFolder);
			string lsFile = Path.Combine(asFolder, Guid.NewGuid().ToString("N") + ".tmp");
			using (File.Create(lsFile)) { }
			return lsFile;
		}

		/// <summary>Copies byteCount bytes from the source's current position to the target's.</summary>
		public static void StreamCopy(Stream aoSource, Stream aoTarget, int aiByteCount)
		{
			byte[] laBuffer = new byte[System.Math.Min(Math.Max(aiByteCount, 1), 81920)];
			int liLeft = aiByteCount;
			while (liLeft > 0)
			{
				int liRead = aoSource.Read(laBuffer, 0, System.Math.Min(laBuffer.Length, liLeft));
				if (liRead <= 0) throw new EndOfStreamException();
				aoTarget.Write(laBuffer, 0, liRead);
				liLeft -= liRead;
			}
		}

		public static string SecureStringToString(SecureString aoValue)
		{
			if (aoValue == null) return string.Empty;
			IntPtr lpText = Marshal.SecureStringToGlobalAllocUnicode(aoValue);
			try { return Marshal.PtrToStringUni(lpText); }
			finally { Marshal.ZeroFreeGlobalAllocUnicode(lpText); }
		}

		/// <summary>Replaces every character not allowed in a file name by the given character.</summary>
		public static string CleanFileName(string asName, char acReplacement)
		{
			if (asName == null) return string.Empty;
			char[] laChars = asName.ToCharArray();
			char[] laInvalid = Path.GetInvalidFileNameChars();
			for (int i = 0; i < laChars.Length; i++)
			{
				if (Array.IndexOf(laInvalid, laChars[i]) >= 0 || laChars[i] == '/' || laChars[i] == '\\' || laChars[i] == ':') laChars[i] = acReplacement;
			}
			return new string(laChars);
		}

		public static bool TryCast<T>(object aoValue, out T aoResult) where T : class
		{
			aoResult = aoValue as T;
			return aoResult != null;
		}

		public static string CreateGuidString() => Guid.NewGuid().ToString();
	}
}
