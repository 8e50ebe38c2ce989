Imports System.Xml.XPath

Public Class FilterCollection
	Inherits LORDATIX.Collections.ObservableKeyedCollection(Of String, FilterBase)

#Region " Read "
	''' <summary>
	''' Moves aoXML onto its children and leaves it on the last one. It does not return to the
	''' parent.
	''' </summary>
	Friend Sub Read(ByVal aoXML As XPathNavigator)
		Dim loFilter As FilterBase = Nothing
		If aoXML.MoveToFirstChild Then
			Do
				' Each child must contain a Property named Variable holding the numeric filter
				' type.
				Dim loType As eFilterVariable = DirectCast(aoXML.SelectSingleNode("Property[@Name='Variable']").ValueAsInt, eFilterVariable)
				Select Case loType

					Case eFilterVariable.Circle
						loFilter = New CircleFilter

					Case eFilterVariable.ColdEdgeAndBracket
						loFilter = New ColdEdgeFilter

					Case eFilterVariable.CompactionMode, eFilterVariable.RollerDirection, eFilterVariable.SensorLocation
						loFilter = New FilterParameterByte

					Case eFilterVariable.DesignName, eFilterVariable.FileID, eFilterVariable.MachineID, eFilterVariable.PassCount
						loFilter = New FilterParameterInt32

					Case eFilterVariable.AirVoids, eFilterVariable.Dielectric, eFilterVariable.DielectricHeight, eFilterVariable.DielectricQuality
						loFilter = New FilterParameterSingle

					Case eFilterVariable.Distance
						loFilter = New DistanceFilter

					Case eFilterVariable.Amplitude, eFilterVariable.Frequency, eFilterVariable.PrimaryRMV, eFilterVariable.ICImpacts
						loFilter = New FilterParameterSingle

					Case eFilterVariable.SensorID, eFilterVariable.SensorOffset
						loFilter = New FilterParameterInt32

					Case eFilterVariable.SurfaceTemperature, eFilterVariable.Speed
						loFilter = New FilterParameterSingle

					Case eFilterVariable.Time
						loFilter = New TimeFilter

					Case eFilterVariable.Location
						' No location filter. return it as unknown so it gets skipped.
						loFilter = Nothing

					' Any other type is read only if CompactorFactory.IcmvFilters lists it.
					' All others are skipped.
					Case Else

						If CompactorFactory.IcmvFilters.Contains(loType) Then
							loFilter = New FilterParameterSingle
						Else
							loFilter = Nothing
						End If

				End Select

				' Skipped children do not stop the remaining ones from being read.
				If loFilter IsNot Nothing Then
					loFilter.Read(aoXML, True)
					Me.Add(loFilter)
				End If

			Loop While aoXML.MoveToNext
		End If
	End Sub
#End Region ' Read

	Friend Overloads Function Contains(ByVal aiFilterType As eFilterVariable) As Boolean
		Return Me.Any(Function(item As FilterBase) item.Variable.GetValue = aiFilterType)
	End Function

	Friend Overloads Function Find(ByVal aiFilterType As eFilterVariable) As FilterBase
		Dim loFilter As FilterBase = Nothing

		' Undefined never matches. SingleOrDefault throws if two filters share the type,
		' while Contains accepts that.
		If aiFilterType <> eFilterVariable.Undefined Then
			loFilter = Me.SingleOrDefault(Function(item As FilterBase) item.Variable.GetValue = aiFilterType)
		End If

		Return loFilter
	End Function
End Class
