' Contract for filter-group name settings: a derived class builds a name, copies from an instance
' of the same kind, clones itself, and reads or writes itself as XML.
Imports System.Xml
Imports System.Xml.XPath

Public MustInherit Class FilterGroupNameInfo

#Region "Public Methods"

	Public MustOverride Function CreateName() As String

#End Region

#Region "Friend Methods"

	Friend MustOverride Sub CopyFrom(ByVal aoSource As FilterGroupNameInfo)

	Friend MustOverride Function DeepCopy() As FilterGroupNameInfo

	Friend MustOverride Function Read(ByVal aoNavigator As XPathNavigator) As Boolean

	Friend MustOverride Sub Write(ByVal aoWriter As XmlWriter)

#End Region

End Class
