#Region " Imports Statements "

Imports System.IO

#End Region ' Imports Statements 

#Region " IProjectReader2 "

''' <summary> Defines an object that reads project data from an LMV file or other
''' source, with methods that allow the developer to manage the open state of
''' the stream.</summary>
Public Interface IProjectReader2
  Inherits IDisposable

  ''' <summary> Gets the directories at the specified path.</summary>
  ''' <param name="asStartPath"> The path to get directories from.</param>
  ''' <returns> An array of directory names from the specified path.</returns>
  Function GetDirectories( asStartPath As String ) As System.Collections.ObjectModel.ReadOnlyCollection( Of String )
 
  ''' <summary> Gets a list of files in the specified path from LMV file system.</summary>
  ''' <param name="asStartPath"> An LMV file path or an empty string for the root.</param>
  ''' <returns> An array of file names.</returns>
  Function GetFiles( asStartPath As String ) As System.Collections.ObjectModel.ReadOnlyCollection( Of String )
 
  ''' <summary> Opens the specified LMV file as a stream.</summary>
  ''' <param name="asFile"> An LMV file path.</param>
  ''' <returns> A stream with read access to the contents of the LMV file.</returns>
  Function OpenStream( asFile As String ) As Stream

  ''' <summary> Opens the specified LMV file as a stream.</summary>
  ''' <param name="aiIndex"> An LMV file index.</param>
  ''' <returns> A stream with read access to the contents of the LMV file.</returns>
  Function OpenStream( aiIndex As Integer ) As Stream
 
  ''' <summary> Creates a System.Xml.XPath.XPathNavigator for reading XML from the specified 
  ''' LMV file.</summary>
  ''' <param name="asFile"> The LMV file to read as XML.</param>
  ''' <returns> A new System.Xml.XPath.XPathNavigator.</returns>
  ''' <seealso cref="System.Xml.XPath.XPathDocument.CreateNavigator()"/>
  Function OpenXPathNavigator(asFile As String) As System.Xml.XPath.XPathNavigator

  ''' <summary> Creates a System.Xml.XPath.XPathNavigator for reading XML from the specified 
  ''' LMV file.</summary>
  ''' <param name="aiIndex"> An LMV file index.</param>
  ''' <returns> A new System.Xml.XPath.XPathNavigator.</returns>
  ''' <seealso cref="System.Xml.XPath.XPathDocument.CreateNavigator()"/>
  Function OpenXPathNavigator(aiIndex As Integer) As System.Xml.XPath.XPathNavigator

End Interface

#End Region  'IProjectReader2
