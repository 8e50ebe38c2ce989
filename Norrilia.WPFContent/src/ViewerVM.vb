Imports System.Xml
Imports System.Xml.XPath
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Reports

''' <summary>
''' Hosts the map viewer; viewer settings go under the Viewer element of the project and map
''' views come from Maps.xml.
''' </summary>
Public NotInheritable Class ViewerVM
    Inherits ContentVM
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Disposal flag that avoids redundant disposal
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Provides access to the maps of the viewer
    ''' </summary>
    ReadOnly Property MapVM As MapParentVM

#End Region

#Region "Methods"

    Sub New(aMapParentViewModel As MapParentVM)
        _MapVM = aMapParentViewModel
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' The MapParentVM passed to the constructor is disposed here, so the caller must not
    ''' dispose or reuse it afterwards.
    ''' </summary>
    Private Overloads Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                MapVM?.Dispose()

            End If

        End If
        ' this object has been disposed.
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Read method for information about the viewer from the Project.norrilia
    ''' </summary>
    ''' <param name="aoReader"></param>
    ''' <param name="aoParentNode"></param>
    Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As XPathNavigator)
        ' Either reader may stay Nothing, when Maps.xml is missing or the parent has no Viewer
        ' node; MapVM.Read gets Nothing then.
        Dim loMapReader As XPathNavigator = Nothing
        Dim loNODReader As XPathNavigator = Nothing

        loNODReader = aoReader.OpenXPathNavigator("Maps.xml")
        If loNODReader IsNot Nothing Then
            loMapReader = loNODReader.SelectSingleNode("MapView")
        End If
        Dim loViewerReader As XPathNavigator = Nothing
        If aoParentNode IsNot Nothing Then
            loViewerReader = aoParentNode.SelectSingleNode("Viewer")
        End If

        MapVM.Read(loViewerReader, loMapReader)
    End Sub

    ''' <summary>
    ''' Write information about the viewer to the Project.norrilia
    ''' </summary>
    ''' <param name="aoWriter"></param>
    Public Overrides Sub Write(aoWriter As XmlWriter)
        ' The element name must match the "Viewer" node that Read selects.
        aoWriter.WriteStartElement("Viewer")
        aoWriter.WriteAttributeString("Version", "1")
        MapVM.Write(aoWriter)
        aoWriter.WriteEndElement()

    End Sub
#End Region

End Class

''' <summary>
''' Enumerates the possible node in the navigation tree of the analysis project file.
''' </summary>
Public Enum AnalysisNavigationLevel
    ''' <summary>
    ''' Values are implicit, so inserting a member shifts the numbers of all later ones.
    ''' </summary>
    None

    'Generated Reports
    FilterReview

    'Fleet Analysis
    Setup
    Results

    'Spot analysis
    MachineSetupCoverage
    Coverage
    Overall
    Sublots
    PaverStop
    ThermalProfile
    LinearFailure
    QualityControl
    MachineSetup
    SublotsCoverage
    CompactionCurves
    ResultsMachineLift
    ResultsMachineLiftCoverage
    ResultsMachineDataLot
    ResultsMachineDataLotCoverage
    ResultsSublot
End Enum
