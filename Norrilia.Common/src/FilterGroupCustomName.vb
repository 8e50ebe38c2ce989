' Name settings whose generated name is simply the stored Name, paired with the FolderID of the
' group's folder. Only Name is written to and read from XML. FolderID is carried through copies
' and constructors but is not persisted, so after Read it keeps its prior value.
Imports System.Xml
Imports System.Xml.XPath

Public NotInheritable Class FilterGroupCustomName
	Inherits FilterGroupNameInfo

#Region "Properties"

	Public Property Name() As String

	Public Property FolderID() As String

#End Region

#Region "Constructor"

	Public Sub New()
		Name = ""
		FolderID = ""
	End Sub

	Public Sub New(ByVal asName As String, ByVal asFolderID As String)
		Name = ""
		FolderID = ""

		Name = asName
		FolderID = asFolderID
	End Sub

	Public Sub New(ByVal aoSource As FilterGroupCustomName)
		Me.New()

		CopyFrom(aoSource)
	End Sub

#End Region

#Region "Public Methods"

	Public Overrides Function CreateName() As String
		' Returns Name unchanged, which may be empty; the generator treats an empty name as a
		' reason to skip creating or renaming a group.
		Return Name
	End Function

#End Region

#Region "FilterGroupNameInfo Implementation"

	Friend Overrides Sub CopyFrom(ByVal aoSource As FilterGroupNameInfo)
		' A source of any other derived type becomes Nothing through TryCast and leaves this
		' instance unchanged.
		CopyFrom(TryCast(aoSource, FilterGroupCustomName))
	End Sub

	Private Overloads Sub CopyFrom(ByVal aoSource As FilterGroupCustomName)
		If aoSource Is Nothing Then
			Exit Sub
		End If

		Name = aoSource.Name
		FolderID = aoSource.FolderID
	End Sub

	Friend Overrides Function DeepCopy() As FilterGroupNameInfo
		' Builds the copy directly from both fields, which gives the same result as the copy
		' constructor.
		Return New FilterGroupCustomName(Name, FolderID)
	End Function

	Friend Overrides Function Read(ByVal aoNavigator As XPathNavigator) As Boolean
		Dim loTempNavi As XPathNavigator = aoNavigator.SelectSingleNode("Name")
		If loTempNavi IsNot Nothing Then
			Name = loTempNavi.Value
		End If

		Return True
	End Function

	Friend Overrides Sub Write(ByVal aoWriter As XmlWriter)
		aoWriter.WriteStartElement("FilterGroupCustomName")
		aoWriter.WriteAttributeString("Version", "1")

		aoWriter.WriteStartElement("Name")
		aoWriter.WriteString(Name)
		aoWriter.WriteEndElement()

		aoWriter.WriteEndElement()  ' FilterGroupCustomName
	End Sub

#End Region

End Class
