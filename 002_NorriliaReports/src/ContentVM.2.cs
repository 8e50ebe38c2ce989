using System.Linq;
using System.Xml;
using System.Xml.XPath;
using Norrilia.Common;
using LORDATIX.UI.Win;

namespace Norrilia.Reports
{
	/// <summary>
	/// Base for report sections; every step is an empty virtual, so a section overrides only the
	/// steps it needs.
	/// </summary>
	public class ContentVM : ViewModelBase2
	{
		public virtual void ClearData()
		{
		}

		/// <summary>
		/// Loads the content from the underlying data files
		/// </summary>
		public virtual void Read(IProjectReader2 aoReader, XPathNavigator aoParentNode)
		{
		}

		/// <summary>
		/// Does nothing here; sections override it to update their shown values.
		/// </summary>
		public virtual void Refresh()
		{
		}
		/// <summary>
		/// Writes the content to the report file
		/// </summary>
		public virtual void Write(XmlWriter aoWriter)
		{
		}

	}
}
