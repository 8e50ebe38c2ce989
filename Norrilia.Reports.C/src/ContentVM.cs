namespace Norrilia.Reports
{
  using System.Xml;
  using System.Xml.XPath;

  using LORDATIX.UI.Win;
  using Norrilia.Common;

  /// <summary>
  /// Base for report content panes. Every member is an empty virtual, so a pane overrides only the
  /// steps it needs and the rest do nothing.
  /// </summary>
  public class ContentVM : ViewModelBase2
  {
    //---------------------------------------------------------------------------

    public virtual void ClearData()
    {
    }

    //---------------------------------------------------------------------------

    /// <summary>
    /// Loads the content from the underlying data files
    /// </summary>
    public virtual void Read(IProjectReader2 aoReader, XPathNavigator aoParentNode)
    {
    }

    //---------------------------------------------------------------------------

    /// <summary>
    /// Does nothing here; sections override it to update their shown values.
    /// </summary>
    public virtual void Refresh()
    {
    }

    //---------------------------------------------------------------------------

    /// <summary>
    /// Writes the content to the report file
    /// </summary>
    public virtual void Write(XmlWriter aoWriter)
    {
    }

    //---------------------------------------------------------------------------
  } // end ContentVM class

} // end namespace Norrilia.Reports
