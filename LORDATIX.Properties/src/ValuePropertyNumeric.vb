Imports System.ComponentModel
Imports LORDATIX.Units

''' -----------------------------------------------------------------------------
''' <summary>
'''   Base for all value type properties that have a numeric in them.
''' </summary>
''' <remarks>
'''   Adds a command to set the unit and a number format to this property.
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ValuePropertyNumeric(Of T As Structure)
    Inherits ValueProperty(Of T)
    Implements INumericProperty

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Set the unit in this property, to another unit if applicable.
    ''' </summary>
    ''' <param name="aiNewUnit"></param>
    ''' <param name="abConvert"></param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Handles all numeric functionality.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property NumericInfo() As NumericInfo Implements INumericProperty.NumericInfo

    Protected Sub New(ByVal aiID As Integer, _
                ByVal asName As String, _
                ByVal aiDataType As eDataType, _
                ByVal aiElementByteSize As Integer)
        MyBase.New(aiID, asName, aiDataType, aiElementByteSize)
        ' Created once and never replaced. It starts without units, so SetUnitSystem does
        ' nothing until InitializeUnits is called.
        _NumericInfo = New NumericInfo
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set the unit system to metric or U.S. customary.
    ''' </summary>
    ''' <param name="abMetric">Set to metric, otherwise US customary.</param>
    ''' <remarks></remarks>
    Public Sub SetUnitSystem(ByVal abMetric As Boolean) Implements INumericProperty.SetUnitSystem
        ' Nothing happens without a unit or without both defaults. Conversion runs only when
        ' the current unit differs from the requested default.
        If NumericInfo.HasUnits Then
            If NumericInfo.DefaultMetricUnit IsNot Nothing AndAlso NumericInfo.DefaultUSCSUnit IsNot Nothing Then
                If abMetric Then
                    'it is a metric value so now check to see if
                    'the current units are metric also
                    If NumericInfo.Unit.ID <> NumericInfo.DefaultMetricUnit.ID Then
                        'if we are not already metric, then convert it
                        SetUnit(NumericInfo.DefaultMetricUnit.ID, True)
                    End If
                Else
                    'it is a USCS value so now check to see if
                    'the current units are USCS also
                    If NumericInfo.Unit.ID <> NumericInfo.DefaultUSCSUnit.ID Then
                        'if we are not already USCS, then convert it to USCS
                        SetUnit(NumericInfo.DefaultUSCSUnit.ID, True)
                    End If
                End If
            End If
        End If
    End Sub


End Class
