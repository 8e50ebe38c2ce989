Imports Norrilia.Readers
Imports LORDATIX.Units
Imports System.Collections.ObjectModel

''' <summary>
''' Builds one UnitInformation for general use and one per machine category. The category set is
''' fixed after construction, because the wrapped dictionary stays local to the constructor.
''' </summary>
Public NotInheritable Class UnitManager

#Region " Properties "

    Friend ReadOnly Property GenericUnits As UnitInformation
    ''' <summary>
    ''' Holds three entries, for Compactor, Mat and Dielectric, each sharing the constructor's
    ''' location unit.
    ''' </summary>
    Public ReadOnly Property MachineUnits As ReadOnlyDictionary(Of eMachineCategory, UnitInformation)

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    ''' Only GenericUnits goes through Update. The machine entries take their units from the
    ''' factory defaults, and this constructor sets only their LocationUnit.
    ''' </summary>
    Public Sub New(ByVal abUseMetric As Boolean, aiLocationUnit As eUnit)
        Dim loItem As UnitInformation
        Dim loTemp = New Dictionary(Of eMachineCategory, UnitInformation)(4)
        '
        Me._GenericUnits = New UnitInformation
        ' For example, metric with Feet gives Celsius temperatures but square feet for Area.
        Me.GenericUnits.Update(abUseMetric, aiLocationUnit)
        '
        loItem = CompactorFactory.CreateDefaultUnits(abUseMetric)
        ' Only LocationUnit is overridden here. Area is not rederived from it, so each machine
        ' entry keeps the Area its factory produced.
        loItem.LocationUnit = aiLocationUnit
        loTemp.Add(eMachineCategory.Compactor, loItem)
        '
        loItem = PmtpFactory.CreateDefaultUnits(abUseMetric)
        loItem.LocationUnit = aiLocationUnit
        loTemp.Add(eMachineCategory.Mat, loItem)
        '
        loItem = DielectricFactory.CreateDefaultUnits(abUseMetric)
        loItem.LocationUnit = aiLocationUnit
        loTemp.Add(eMachineCategory.Dielectric, loItem)
        '
        Me._MachineUnits = New ReadOnlyDictionary(Of eMachineCategory, UnitInformation)(loTemp)
    End Sub

#End Region 'Methods

End Class
