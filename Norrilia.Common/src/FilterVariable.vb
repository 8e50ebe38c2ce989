Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' This is the filter variable setting. Most variables map one-to-one onto an eDataSource,
''' which supplies their display name.
''' </summary>
Public NotInheritable Class FilterVariable
    Inherits TGInt32

    ''' <summary>
    ''' The constructor is Friend, so only code in this assembly creates instances. The id and name
    ''' go to the TGInt32 base unchanged.
    ''' </summary>
    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' Shadows hides the base class's GetValue by name. A reference typed as FilterVariable gets
    ''' the enum, while a reference typed as TGInt32 still calls the base member.
    ''' </summary>
    Public Shadows Function GetValue() As eFilterVariable
        ' The stored integer is cast to the enum without a range check. An integer with no named
        ' member passes through unchanged and then falls to Case Else in ToDataSource.
        Return CType(MyBase.InternalValue, eFilterVariable)
    End Function

    Friend Function ToDataSource() As eDataSource
        ' The instance mapping delegates to the shared overload, so both use one table. It maps
        ' whatever value the setting holds at the moment of the call.
        Return FilterVariable.ToDataSource(GetValue)
    End Function

    ''' <summary>
    ''' Some names differ from their data source: DielectricHeight reads Height,
    ''' DielectricQuality reads ModelQuality and MachineID reads VehicleID.
    ''' </summary>
    Friend Shared Function ToDataSource(aiVariable As eFilterVariable) As eDataSource
        ' Each case returns at once, and the cases are distinct enum members, so their order has
        ' no effect. A new filter variable needs its own case here. Without one it quietly maps to
        ' None, and both ToString methods then show the text DataSourceType gives for None.
        Select Case aiVariable
            Case eFilterVariable.AirVoids
                Return eDataSource.AirVoids
            Case eFilterVariable.Amplitude
                Return eDataSource.Amplitude
            Case eFilterVariable.CompactionMode
                Return eDataSource.CompactionMode
            Case eFilterVariable.DesignName
                Return eDataSource.DesignName
            Case eFilterVariable.Dielectric
                Return eDataSource.Dielectric
            Case eFilterVariable.DielectricDensity
                Return eDataSource.DielectricDensity
            Case eFilterVariable.DielectricHeight
                Return eDataSource.Height
            Case eFilterVariable.DielectricQuality
                Return eDataSource.ModelQuality
            Case eFilterVariable.Distance
                Return eDataSource.Distance
            Case eFilterVariable.FileID
                Return eDataSource.FileID
            Case eFilterVariable.Frequency
                Return eDataSource.Frequency
            Case eFilterVariable.ICImpacts
                Return eDataSource.ICImpacts
            Case eFilterVariable.IcmvBomagCmv
                Return eDataSource.IcmvBomagCmv
            Case eFilterVariable.IcmvCaterpillarCMV
                Return eDataSource.IcmvCaterpillarCMV
            Case eFilterVariable.IcmvCCV
                Return eDataSource.IcmvCCV
            Case eFilterVariable.IcmvDynapacCMV
                Return eDataSource.IcmvDynapacCMV
            Case eFilterVariable.IcmvDynapacEVIB1
                Return eDataSource.IcmvDynapacEVIB1
            Case eFilterVariable.IcmvDynapacEVIB2
                Return eDataSource.IcmvDynapacEVIB2
            Case eFilterVariable.IcmvEDV
                Return eDataSource.IcmvEDV
            Case eFilterVariable.IcmvEVIB
                Return eDataSource.IcmvEVIB
            Case eFilterVariable.IcmvHMV
                Return eDataSource.IcmvHMV
            Case eFilterVariable.IcmvLeicaCMV
                Return eDataSource.IcmvLeicaCmv
            Case eFilterVariable.IcmvMCI
                Return eDataSource.IcmvMCI
            Case eFilterVariable.IcmvMDP
                Return eDataSource.IcmvMDP
            Case eFilterVariable.IcmvTopconCMV
                Return eDataSource.IcmvTopconCMV
            Case eFilterVariable.IcmvTrimbleCMV
                Return eDataSource.IcmvTrimbleCMV
            Case eFilterVariable.IcmvVolvoCMV
                Return eDataSource.IcmvVolvoCMV
            Case eFilterVariable.IcmvVoelkelCMV
                Return eDataSource.IcmvVoelkelCMV
            Case eFilterVariable.IcmvEconomizer
                Return eDataSource.IcmvEconomizer
            Case eFilterVariable.MachineID
                Return eDataSource.VehicleID
            Case eFilterVariable.PassCount
                Return eDataSource.PassCount
            Case eFilterVariable.RollerDirection
                Return eDataSource.RollerDirection
            Case eFilterVariable.SensorID
                Return eDataSource.SensorID
            Case eFilterVariable.SensorLocation
                Return eDataSource.SensorLocation
            Case eFilterVariable.SensorOffset
                Return eDataSource.SensorOffset
            Case eFilterVariable.Speed
                Return eDataSource.Speed
            Case eFilterVariable.SurfaceTemperature
                Return eDataSource.SurfaceTemperature
            Case eFilterVariable.Time
                Return eDataSource.Time
            ' Variables without a data source, such as ColdEdgeAndBracket, map to eDataSource
            ' value 0.
            Case Else
                Return eDataSource.None
        End Select
    End Function

    ''' <summary>
    ''' ColdEdgeAndBracket is checked first because it has no data source to take a name from.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' This check must come before the data source lookup. ColdEdgeAndBracket falls to Case
        ' Else in ToDataSource, and without the check its label would be the None text.
        If GetValue() = eFilterVariable.ColdEdgeAndBracket Then
            Return Languages.Strings.ColdEdgeFilter
        Else
            ' For example, DielectricHeight maps to eDataSource.Height, so its label is whatever
            ' DataSourceType.ToString returns for Height.
            Return DataSourceType.ToString(ToDataSource())
        End If
    End Function

    ''' <summary>
    ''' Unlike the instance ToString, this one gives IcmvBomagCmv a fixed, unlocalized label, so
    ''' the two can return different text for that variable.
    ''' </summary>
    Public Overloads Shared Function ToString(Value As eFilterVariable) As String

        ' Only ColdEdgeAndBracket and IcmvBomagCmv are handled directly. Every other value,
        ' including unnamed integers cast to the enum, goes through the shared mapping.
        Select Case Value
            Case eFilterVariable.ColdEdgeAndBracket
                Return Languages.Strings.ColdEdgeFilter
            Case eFilterVariable.IcmvBomagCmv
                Return "ICMV BOMAG CMV"
            Case Else
                ' For example, MachineID maps to VehicleID, so its text is the VehicleID data
                ' source label. DielectricQuality likewise takes the ModelQuality label.
                Return DataSourceType.ToString(FilterVariable.ToDataSource(Value))
        End Select

    End Function

End Class
