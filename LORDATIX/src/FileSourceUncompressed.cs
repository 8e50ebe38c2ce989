using System.Globalization;
using System.IO;
using LORDATIX;

namespace LORDATIX
{
	/// <summary>
	/// Source backed by a single file on disk. Every index overload returns that same file; a path
	/// overload only the file's own name (other files, e.g. "Server.xml", are not in this source).
	/// </summary>
	public sealed class FileSourceUncompressed : FileSource
	{
		/// <summary>
		/// Without an ID, a fresh GUID in "N" form (32 hex digits with no dashes) is used, so each
		/// instance is unique.
		/// </summary>
		public FileSourceUncompressed(string asFile, bool abIsDirect)
			: this(asFile, abIsDirect, System.Guid.NewGuid().ToString("N", CultureInfo.InvariantCulture))
		{
		}

		public FileSourceUncompressed(string asFile, bool abIsDirect, string asID)
		{
			this.FullPath = asFile;
			this.ID = asID;
			this.IsDirect = abIsDirect;
			this.Paths.Add(Path.GetFileName(asFile));

			// Records the size at construction; a missing file leaves UncompressedLength at 0.
			this.Update();
		}

		public override void Update()
		{
			if (!File.Exists(this.FullPath))
				return;
				
			this.UncompressedLength = Utility.GetFileSize(this.FullPath);
		}

		public override Stream OpenStream()
		{
			// Opens with FileShare.Read, so writers are blocked while the stream is open. The
			// stream belongs to the caller, who must dispose it.
			return new FileStream(this.FullPath, FileMode.Open, FileAccess.Read, FileShare.Read, 32768, FileOptions.SequentialScan);
		}

		public override Stream OpenStream(int aiIndex)
		{
			return this.OpenStream();
		}

		public override Stream OpenStream(string asPath)
		{
			return string.Equals(asPath, this.Paths[0], System.StringComparison.OrdinalIgnoreCase) ? this.OpenStream() : null;
		}

		public override bool RetrieveFile()
		{
			// Reports true only if the file still exists with the size recorded by the last
			// Update, which serves as a cheap check for an unchanged file.
			return File.Exists(this.FullPath) && Utility.GetFileSize(this.FullPath) == this.UncompressedLength;
		}

		public override bool RetrieveFile(int aiIndex)
		{
			return this.RetrieveFile();
		}

		public override bool RetrieveFile(string asPath)
		{
			return this.RetrieveFile();
		}
	}
}
