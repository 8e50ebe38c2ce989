/*
 * Gives SharpZipLib a new read-only stream over a disk file each time GetSource is called.
 */
using System.IO;
using ICSharpCode.SharpZipLib.Zip;

namespace Norrilia.Common
{
	public class StaticDiskDataSource2 : IStaticDataSource
	{
		private string _fileName;
		
		public StaticDiskDataSource2(string fileName)
		{
			_fileName = fileName;
		}
		
		public Stream GetSource()
		{
			// FileShare.ReadWrite lets the file open even while other handles are reading or
			// writing it.
			return File.Open(_fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
		}	
	}
}
