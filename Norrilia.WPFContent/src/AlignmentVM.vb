' Builds the display model for one alignment. The constructor captures the key and name, then
' turns the geometry lines and station regions into name/key list items. Both lists are filled
' once here and are not kept in step with the source alignment afterwards.
Imports System.Collections.ObjectModel
Imports Norrilia.Common
Imports LORDATIX.UI.Win
Imports LORDATIX.Properties

Public NotInheritable Class AlignmentVM
    Inherits LORDATIX.ObservableObject

#Region "Constructors"

    Public Sub New(aoAlignment As Alignment)
        _Value = aoAlignment.Key
        Me.Text = aoAlignment.Name.GetValue

        ' Regions is a plain Collection, so items added later raise no change notification, unlike
        ' the observable Lines.
        _Regions = New Collections.ObjectModel.Collection(Of ListItem(Of String))
        _Lines = New ObservableCollection(Of ListItem(Of String))

        For Each loLine In aoAlignment.GeometryCollection.Values
            Lines.Add(New ListItem(Of String)(loLine.Name.GetValue, loLine.Key))
        Next
        For Each loRegion In aoAlignment.StationRegions
            Regions.Add(New ListItem(Of String)(loRegion.Name.GetValue, loRegion.Key))
        Next
    End Sub

#End Region

#Region "Properties"

    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            Me.Set(mText, value, "Text")
        End Set
    End Property
    Private mText As String

    Public ReadOnly Property Value As String

    Public ReadOnly Property Regions As Collection(Of ListItem(Of String))

    Public ReadOnly Property Lines As ObservableCollection(Of ListItem(Of String))

#End Region

End Class
