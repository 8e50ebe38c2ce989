using System;
using System.Collections.Generic;
using System.IO;

namespace LORDATIX
{
	/// <summary>
	/// Base class for an openable source of one or more files. Dispose deletes TempFile.
	/// </summary>
	public abstract class FileSource : IDisposable
	{
		#region Data Members

		public string ID { get; protected set; } = "";

		public bool IsDirect { get; protected set; }

		public long UncompressedLength { get; protected set; }

		/// <summary>
		/// Protected copy of the working file, if any. It starts out empty; while it is empty,
		/// <see cref="WorkingFile"/> points to the source <see cref="FullPath"/>. The file is deleted when the source is disposed.
		/// </summary>
		protected string TempFile { get; set; } = "";

		public int MajorTypeID { get; set; }

		public int MinorTypeID { get; set; }

		public bool IsCompressed { get; protected set; }

		private string mFullPath = string.Empty;

		public string FullPath
		{
			get { return this.mFullPath; }
			// FileName is always derived from the path. FriendlyName is set only while it is
			// empty, so the first assigned path supplies the friendly name, and a friendly name
			// set earlier is kept.
			protected set
			{
				this.mFullPath = value;
				this.FileName = Path.GetFileName(this.FullPath);

				if (string.IsNullOrEmpty(this.FriendlyName))
				{
					this.FriendlyName = this.FileName;
				}
			}
		}

		public string OriginalPath {get; set;} = "";

		public string FileName {get; private set;} = string.Empty;

		public string FriendlyName { get; protected set; } = string.Empty;

		public string WorkingFile
		{
			get
			{
				// An empty TempFile means the source is read directly at FullPath.
				if (string.IsNullOrEmpty(this.TempFile))
				{
					return this.FullPath;
				}

				return this.TempFile;
			}
		}

		public List<string> Paths { get; } = new List<string>();

		#endregion

		#region Constructor/Destructor

		protected FileSource()
		{
		}

		#endregion

		public abstract Stream OpenStream();

		public abstract Stream OpenStream(int aiIndex);

		public abstract Stream OpenStream(string asPath);

		public abstract bool RetrieveFile();

		public abstract bool RetrieveFile(int aiIndex);

		public abstract bool RetrieveFile(string asPath);

		public abstract void Update();

		#region IDisposable Support

		private bool disposedValue = false; // To detect redundant calls

		/// <summary>
		/// Runs once. TempFile is deleted even when it is an empty string, so the delete helper is
		/// called with an empty path.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!this.disposedValue)
			{
				if (disposing)
				{
					// Dispose managed state (managed objects).
					Utility.DeleteFile(this.TempFile);
				}

				this.disposedValue = true;
			}
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion
	}
}
