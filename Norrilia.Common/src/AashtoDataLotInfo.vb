' Holds the parts of a data-lot name (route, material, lift, offset and direction), builds a
' display name from them, and copies, reads and writes those parts as XML for the base class. Read
' looks up each child element by name and keeps the current value when an element is absent. Write
' emits the same element names inside an AashtoDataLotInfo element. The copy constructor and
' DeepCopy both go through CopyFrom, so a new field must be added to CopyFrom, Read and Write
' together.
Imports System.Xml
Imports System.Xml.XPath

Public NotInheritable Class AashtoDataLotInfo
	Inherits FilterGroupNameInfo

#Region "Properties"

	Public Property RouteSystem() As String

	Public Property RouteName() As String

	Public Property Material() As String

	Public Property LiftNumber() As Integer

	Public Property CenterlineOffset() As String

	Public Property TravelDirection() As String

#End Region

#Region "Constructor"

	Public Sub New()
		RouteSystem = ""
		RouteName = ""
		Material = ""
		' LiftNumber starts at 1 so that a new instance already meets the LiftNumber >= 1 rule in
		' IsValid.
		LiftNumber = 1
		CenterlineOffset = ""
		TravelDirection = ""
	End Sub

	Public Sub New(ByVal aoSource As AashtoDataLotInfo)
		Me.New()

		CopyFrom(aoSource)
	End Sub

#End Region

#Region "Public Methods"

	Public Function IsValid() As Boolean
		' CreateName needs only RouteName, Material and a lift of at least 1; RouteSystem,
		' CenterlineOffset and TravelDirection may be blank.
		Return Not String.IsNullOrWhiteSpace(RouteName) AndAlso Not String.IsNullOrWhiteSpace(Material) AndAlso LiftNumber >= 1
	End Function

	Public Function IsValidDataLotName() As Boolean
		' Stricter than IsValid because RouteSystem and CenterlineOffset must also be set;
		' CreateName does not use this check.
		Return Not String.IsNullOrWhiteSpace(RouteSystem) AndAlso Not String.IsNullOrWhiteSpace(RouteName) AndAlso
			 Not String.IsNullOrWhiteSpace(Material) AndAlso Not String.IsNullOrWhiteSpace(CenterlineOffset) AndAlso LiftNumber >= 1
	End Function

	Public Overrides Function CreateName() As String
		If Not IsValid() Then
			Return String.Empty
		End If

		Dim lsOffsetName As String
		' TravelDirection is used only when CenterlineOffset is set, so a direction with no offset
		' is dropped from the name.
		If String.IsNullOrWhiteSpace(CenterlineOffset) Then
			lsOffsetName = String.Empty
		ElseIf String.IsNullOrWhiteSpace(TravelDirection) Then
			lsOffsetName = String.Format("-{0}", CenterlineOffset)
		Else
			lsOffsetName = String.Format("-{0}-{1}", CenterlineOffset, TravelDirection)
		End If

		' Example: RouteSystem "SR", RouteName "12", Material "HMA", LiftNumber 2,
		' CenterlineOffset "5" and TravelDirection "NB" give "SR12-HMA-L2-5-NB"; RouteSystem and
		' RouteName are joined with no separator.
		Return String.Format("{0}{1}-{2}-L{3}{4}", RouteSystem, RouteName, Material, LiftNumber, lsOffsetName)
	End Function

#End Region

#Region "FilterGroupNameInfo Implementation"

	Friend Overrides Sub CopyFrom(ByVal aoSource As FilterGroupNameInfo)
		' TryCast turns a source of any other derived type into Nothing, and the overload then
		' leaves this instance unchanged.
		CopyFrom(TryCast(aoSource, AashtoDataLotInfo))
	End Sub

	Private Overloads Sub CopyFrom(ByVal aoSource As AashtoDataLotInfo)
		If aoSource Is Nothing Then
			Exit Sub
		End If

		RouteSystem = aoSource.RouteSystem
		RouteName = aoSource.RouteName
		Material = aoSource.Material
		LiftNumber = aoSource.LiftNumber
		CenterlineOffset = aoSource.CenterlineOffset
		TravelDirection = aoSource.TravelDirection
	End Sub

	Friend Overrides Function DeepCopy() As FilterGroupNameInfo
		Return New AashtoDataLotInfo(Me)
	End Function

	Friend Overrides Function Read(ByVal aoNavigator As XPathNavigator) As Boolean
		Dim loTempNavi As XPathNavigator = aoNavigator.SelectSingleNode("RouteSystem")
		If loTempNavi IsNot Nothing Then
			RouteSystem = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("RouteName")
		If loTempNavi IsNot Nothing Then
			RouteName = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("Material")
		If loTempNavi IsNot Nothing Then
			Material = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("LiftNumber")
		If loTempNavi IsNot Nothing Then
			' ValueAsInt throws when the element text is not an integer.
			LiftNumber = loTempNavi.ValueAsInt
		End If

		loTempNavi = aoNavigator.SelectSingleNode("CenterlineOffset")
		If loTempNavi IsNot Nothing Then
			CenterlineOffset = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("TravelDirection")
		If loTempNavi IsNot Nothing Then
			TravelDirection = loTempNavi.Value
		End If

		' Always reports success, because missing elements are not treated as errors.
		Return True
	End Function

	Friend Overrides Sub Write(ByVal aoWriter As XmlWriter)
		aoWriter.WriteStartElement("AashtoDataLotInfo")
		aoWriter.WriteAttributeString("Version", "1")

		aoWriter.WriteStartElement("RouteSystem")
		aoWriter.WriteString(RouteSystem)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("RouteName")
		aoWriter.WriteValue(RouteName)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("Material")
		aoWriter.WriteString(Material)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("LiftNumber")
		aoWriter.WriteValue(LiftNumber)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("CenterlineOffset")
		aoWriter.WriteString(CenterlineOffset)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("TravelDirection")
		aoWriter.WriteString(TravelDirection)
		aoWriter.WriteEndElement()

		aoWriter.WriteEndElement()  'AashtoDataLotInfo
	End Sub

#End Region

End Class
