' Holds the number, date, lift and centerline offset used to build a filter group name, and
' implements the base class's copy and XML read and write contract. Read keeps existing values for
' any absent element. Write emits matching elements inside an AashtoFilterGroupInfo element, and
' the copy constructor and DeepCopy both go through CopyFrom.
Imports System.Xml
Imports System.Xml.XPath

Public NotInheritable Class AashtoFilterGroupInfo
	Inherits FilterGroupNameInfo

#Region "Properties"

	Public Property Number() As String

	Public Property SelectedDate() As DateTime

	Public Property Lift() As String

	Public Property CenterlineOffset() As String

#End Region

#Region "Constructor"

	''' <summary>
	''' Number and SelectedDate are left unset, so Number is Nothing and IsValid fails until Number
	''' is assigned; SelectedDate keeps DateTime's default value.
	''' </summary>
	Public Sub New()
		Lift = ""
		CenterlineOffset = ""
	End Sub

	Public Sub New(ByVal aoSource As AashtoFilterGroupInfo)
		Me.New()

		CopyFrom(aoSource)
	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' All three text parts must be non-blank, but SelectedDate is not checked.
	''' </summary>
	Public Function IsValid() As Boolean
		Return Not String.IsNullOrWhiteSpace(Lift) AndAlso Not String.IsNullOrWhiteSpace(CenterlineOffset) AndAlso
		 Not String.IsNullOrWhiteSpace(Number)
	End Function

	Public Overrides Function CreateName() As String
		If Not IsValid() Then
			Return String.Empty
		End If

		' The date is written as two-digit month, day and year with no separators. For example,
		' Number "101", Lift "2" and CenterlineOffset "5R" give "101 " followed by those six
		' digits, then " 2-5R".
		Return String.Format("{0} {1:MMddyy} {2}-{3}", Number, SelectedDate, Lift, CenterlineOffset)
	End Function

#End Region

#Region "FilterGroupNameInfo Implementation"

	Friend Overrides Sub CopyFrom(ByVal aoSource As FilterGroupNameInfo)
		CopyFrom(TryCast(aoSource, AashtoFilterGroupInfo))
	End Sub

	Private Overloads Sub CopyFrom(ByVal aoSource As AashtoFilterGroupInfo)
		If aoSource Is Nothing Then
			Exit Sub
		End If

		Number = aoSource.Number
		SelectedDate = aoSource.SelectedDate
		Lift = aoSource.Lift
		CenterlineOffset = aoSource.CenterlineOffset
	End Sub

	Friend Overrides Function DeepCopy() As FilterGroupNameInfo
		Return New AashtoFilterGroupInfo(Me)
	End Function

	Friend Overrides Function Read(ByVal aoNavigator As XPathNavigator) As Boolean
		Dim loTempNavi As XPathNavigator = aoNavigator.SelectSingleNode("Number")
		If loTempNavi IsNot Nothing Then
			Number = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("SelectedDate")
		If loTempNavi IsNot Nothing Then
			' ValueAsDateTime throws on text that is not an XML dateTime; Write uses WriteValue
			' for this element, which produces that format.
			SelectedDate = loTempNavi.ValueAsDateTime
		End If

		loTempNavi = aoNavigator.SelectSingleNode("Lift")
		If loTempNavi IsNot Nothing Then
			Lift = loTempNavi.Value
		End If

		loTempNavi = aoNavigator.SelectSingleNode("CenterlineOffset")
		If loTempNavi IsNot Nothing Then
			CenterlineOffset = loTempNavi.Value
		End If

		' Always reports success, even when some elements were missing.
		Return True
	End Function

	Friend Overrides Sub Write(ByVal aoWriter As XmlWriter)
		aoWriter.WriteStartElement("AashtoFilterGroupInfo")
		aoWriter.WriteAttributeString("Version", "1")

		aoWriter.WriteStartElement("Number")
		aoWriter.WriteString(Number)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("SelectedDate")
		aoWriter.WriteValue(SelectedDate)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("Lift")
		aoWriter.WriteString(Lift)
		aoWriter.WriteEndElement()

		aoWriter.WriteStartElement("CenterlineOffset")
		aoWriter.WriteString(CenterlineOffset)
		aoWriter.WriteEndElement()

		aoWriter.WriteEndElement()  'AashtoFilterGroupInfo
	End Sub

#End Region

End Class
