' Creates and renames filter groups whose names come straight from a user-supplied
' FilterGroupCustomName. Each group it creates is tagged with this generator's Key as its
' GeneratorID, so later it renames only groups it owns. A successful create or rename copies the
' settings into RecentSettings. CreateSettings rebuilds name settings either from an existing
' group or from a FilterGroupCustomName XML element.
Imports LORDATIX.Properties

Public NotInheritable Class CustomLibraryGenerator
	Inherits FilterNameTemplate

#Region "Nested Enums"

	Private Enum eProperty As Integer
		GroupName = 1
		FolderID
	End Enum

#End Region

#Region "Public Properties"

	''' <summary>
	''' Holds the settings of the most recent successful create or rename; values are copied in, so
	''' the caller's object is not kept.
	''' </summary>
	Public ReadOnly Property RecentSettings() As FilterGroupCustomName = New FilterGroupCustomName()

#End Region

#Region "Private Properties"

	Private ReadOnly Property FolderID() As TGString
		Get
			Return Properties.ItemAsString(eProperty.FolderID)
		End Get
	End Property

#End Region

#Region "Constructor"

	Public Sub New()
		Properties.Add(eProperty.FolderID, "FolderID", eDataType.String)

		' Key "1" is stamped as GeneratorID on every group this generator creates, and it is
		' checked before any rename.
		Key = "1"
		FolderID.SetValue("")
		Name = "(None)"
	End Sub

#End Region

#Region "Protected Methods"

	Friend Overrides Function CreateSettings(ByVal aoGroup As FilterGroup) As FilterGroupNameInfo
		Return New FilterGroupCustomName(aoGroup.Name, aoGroup.FolderID.GetValue())
	End Function

	Friend Overrides Function CreateSettings(ByVal aoNavigator As System.Xml.XPath.XPathNavigator) As FilterGroupNameInfo
		Dim loNewSettings As FilterGroupCustomName = Nothing

		' Returns Nothing when the element is absent or Read reports failure. Read restores only
		' Name, so FolderID stays empty.
		Dim loTemp As System.Xml.XPath.XPathNavigator = aoNavigator.SelectSingleNode("FilterGroupCustomName")
		If loTemp IsNot Nothing Then
			loNewSettings = New FilterGroupCustomName()
			If Not loNewSettings.Read(loTemp) Then
				loNewSettings = Nothing
			End If
		End If

		Return loNewSettings
	End Function

#End Region

#Region "Public Methods"

	''' <summary>
	''' Returns the new group's key, or an empty string when the name is empty or already exists in
	''' the target folder.
	''' </summary>
	Public Function CreateGroups(ByVal aoGroups As FilterGroupCollection, ByVal aoNewSettings As FilterGroupCustomName) As String
		Dim lsNewGroupKey As String = ""

		If aoGroups Is Nothing Then
			Throw New ArgumentNullException("aoGroups")
		End If

		If aoNewSettings Is Nothing Then
			Throw New ArgumentNullException("aoNewSettings")
		End If

		'Add new group
		Dim lsNewName As String = aoNewSettings.CreateName()
		' The duplicate check is scoped to the target folder, so the same name may exist in
		' another folder.
		If Not String.IsNullOrEmpty(lsNewName) AndAlso Not aoGroups.Contains(lsNewName, aoNewSettings.FolderID) Then
			Dim loNewGroup As New FilterGroup(aoNewSettings)
			loNewGroup.FolderID.SetValue(aoNewSettings.FolderID)
			loNewGroup.GeneratorID.SetValue(Key)
			loNewGroup.CanRename.SetValue(True)
			loNewGroup.CanMove.SetValue(True)

			aoGroups.Add(loNewGroup)
			lsNewGroupKey = loNewGroup.Key

			RecentSettings.CopyFrom(aoNewSettings)
		End If

		Return lsNewGroupKey
	End Function

	Public Sub CreateGroups(ByVal aoGroups As FilterGroupCollection, ByVal aoNewSettings As FilterGroupCustomName, ByVal aOldSettings As FilterGroupCustomName)
		Dim lsNewName As String = ""

		If aoGroups Is Nothing Then
			Throw New ArgumentNullException("aoGroups")
		End If

		If aoNewSettings Is Nothing Then
			Throw New ArgumentNullException("aoNewSettings")
		End If

		If aOldSettings Is Nothing Then
			Throw New ArgumentNullException("aOldSettings")
		End If

		Dim loGroup As FilterGroup = aoGroups.Find(aOldSettings.Name, aOldSettings.FolderID)
		' A group that is missing or owned by another generator leaves lsNewName empty, so the
		' rename below is skipped.
		If loGroup IsNot Nothing AndAlso loGroup.GeneratorID.GetValue() = Key Then
			lsNewName = aoNewSettings.CreateName()
		End If

		' A non-empty lsNewName means loGroup was found above. A new name that already exists in
		' the target folder leaves the group unchanged.
		If Not String.IsNullOrEmpty(lsNewName) AndAlso Not aoGroups.Contains(lsNewName, aoNewSettings.FolderID) Then
			loGroup.Rename(aoNewSettings)
			loGroup.FolderID.SetValue(aoNewSettings.FolderID)

			RecentSettings.CopyFrom(aoNewSettings)
		End If
	End Sub

#End Region

End Class
