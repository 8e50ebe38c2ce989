/*
 * Base for managers that own a list of FileSource objects and expose it read-only while derived
 * classes fill the protected collection. Index overloads look up a position in that list and call
 * the object-based forms. Type queries scan the list by MajorTypeID and MinorTypeID. Removing a
 * source, or disposing the manager, disposes the sources involved.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading;
using LORDATIX;

namespace LORDATIX
{
	public abstract class FileSourceManager : IDisposable
	{
		/// <summary>
		/// Derived classes add sources here. FileSources wraps this same collection, so additions
		/// show through it at once.
		/// </summary>
		protected Collection<FileSource> mFileSources { get; }

		public string MappingPath {get; set;} = string.Empty;

		public ReadOnlyCollection<FileSource> FileSources { get; }

		#region Constructor/Destructor

		protected FileSourceManager()
		{
			this.mFileSources = new Collection<FileSource>();
			this.FileSources = new ReadOnlyCollection<FileSource>(this.mFileSources);
		}

		#endregion

		public abstract FileSourceResult RetrieveData(FileSource aSource, bool aFileRequested, CancellationToken aCancelToken);

		public FileSourceResult RetrieveData(int aIndex, bool aFileRequested, CancellationToken aCancelToken)
		{
			// Without a file request, the index is never looked up and Success with an empty
			// description is returned.
			if (aFileRequested)
				return this.RetrieveData(this.FileSources[aIndex], aFileRequested, aCancelToken);

			return new FileSourceResult(eFileSourceResult.Success, null);
		}

		public abstract FileSourceReader CreateReader(FileSource aoSource);

		public FileSourceReader CreateReader(int aiIndex)
		{
			return this.CreateReader(this.FileSources[aiIndex]);
		}

		/// <summary>
		/// Scans the source archive, if needed, to determine the file type information.
		/// </summary>
		public virtual void DetermineFileTypes()
		{
		}

		public virtual bool MergeKeys(FileSourceManager aPrevious, Collection<string> aKeys)
		{
			foreach (FileSource fileSource in this.FileSources)
			{
				// The base version adds every source's ID to aKeys, ignores aPrevious and reports
				// false.
				aKeys.Add(fileSource.ID);
			}
			return false;
		}

		public ReadOnlyCollection<int> FileTypeIndexes(int aiTypeID)
		{
			var list = new System.Collections.Generic.List<int>(this.FileSources.Count);
			for (int i = 0; i < this.FileSources.Count; i++)
			{
				// Returns positions, not sources: with major types [1, 2, 1], asking for 1 gives
				// [0, 2].
				if (this.FileSources[i].MajorTypeID == aiTypeID)
				{
					list.Add(i);
				}
			}
			return new ReadOnlyCollection<int>(list);
		}

		public ReadOnlyCollection<int> FileTypeIndexes(int aiMajorTypeID, int aiMinorTypeID)
		{
			var list = new System.Collections.Generic.List<int>(this.FileSources.Count);
			for (int i = 0; i < this.FileSources.Count; i++)
			{
				if (this.FileSources[i].MajorTypeID == aiMajorTypeID && this.FileSources[i].MinorTypeID == aiMinorTypeID)
				{
					list.Add(i);
				}
			}
			return new ReadOnlyCollection<int>(list);
		}

		public int FileTypeCount(int aiTypeID)
		{
			int result = 0;
			for (int i = 0; i < this.FileSources.Count; i++)
			{
				if (this.FileSources[i].MajorTypeID == aiTypeID)
				{
					result++;
				}
			}
			return result;
		}

		public int FileTypeCount(int aiTypeID, int aiMinorTypeID)
		{
			int result = 0;
			for (int i = 0; i < this.FileSources.Count; i++)
			{
				if (this.FileSources[i].MajorTypeID == aiTypeID && this.FileSources[i].MinorTypeID == aiMinorTypeID)
				{
					result++;
				}
			}
			return result;
		}

		public void RemoveFile(int aIndex)
		{
			this.RemoveFile(this.FileSources[aIndex]);
		}

		public void RemoveFile(FileSource aInfo)
		{
			if (aInfo != null)
			{
				// Disposes the source before taking it out of the list, so it runs its own
				// cleanup. A null argument does nothing.
				aInfo.Dispose();
				this.mFileSources.Remove(aInfo);
			}
		}


		#region IDisposable Support

		private bool disposedValue = false; // To detect redundant calls

		protected virtual void Dispose(bool disposing)
		{
			if (!this.disposedValue)
			{
				if (disposing)
				{
					// Sources are disposed but left in the collection; the flag makes a second
					// Dispose call do nothing.
					foreach (FileSource f in this.FileSources)
					{
						if (f != null)
							f.Dispose();
					}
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
