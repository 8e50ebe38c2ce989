/*
 * Lets a window expose its properties, save them to a file, load them back and announce changes.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface IWindowProperties
	{
		event EventHandler PropertiesChanged;

		object GetProperties();

		string WindowDisplayName
		{
			get;
		}

		void PersistProperties(string fileName);

		void ReadPropertiesFromFile(string fileName);
	}
}
