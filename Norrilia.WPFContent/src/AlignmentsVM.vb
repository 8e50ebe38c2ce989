' Report content that hands its map state to a MapParentVM. Read combines the saved "Alignments"
' node with the default MapView from the ViewAlignment.xml resource, and Write emits the
' "Alignments" element that Read looks for. Disposing this object disposes the MapParentVM passed
' in, so the caller gives up ownership of it.
Imports System.Windows
Imports Norrilia.Common

''' <summary>
''' The ViewModel for the Alignments Report
''' </summary>
Public NotInheritable Class AlignmentsVM
    Inherits Norrilia.Reports.ContentVM
    Implements IDisposable

#Region "Constructors"

    Public Sub New(aMapParentViewModel As MapParentVM)
        _MapVM = aMapParentViewModel
        ' Hides the alignment picker on the map while this report is in use.
        MapVM.AlignmentSelectionVisibility = Visibility.Collapsed
    End Sub

#End Region

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private disposedValue As Boolean

    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                MapVM?.Dispose()
            End If
        End If
        ' This is set even on repeat calls, so a second Dispose does nothing.
        disposedValue = True
    End Sub
#End Region

#Region "Properties"

    Private Const ResourceName As String = "ViewAlignment.xml"

    Public ReadOnly Property MapVM As MapParentVM

#End Region

#Region "Methods"

    Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As Xml.XPath.XPathNavigator)

        Dim loMvmNode As Xml.XPath.XPathNavigator = Nothing
        Dim loMapViews As System.Xml.XPath.XPathNavigator = Nothing
        Dim loMapView As Xml.XPath.XPathNavigator = Nothing

        loMapViews = aoReader.OpenXPathNavigator(ResourceName)
        If loMapViews IsNot Nothing Then
            loMapView = loMapViews.SelectSingleNode("MapView")
        End If

        If aoParentNode IsNot Nothing Then
            loMvmNode = aoParentNode.SelectSingleNode("Alignments")
        End If

        ' Either node may be Nothing when the resource or the saved element is absent; both are
        ' passed to MapVM.Read as they are.
        MapVM.Read(loMvmNode, loMapView)

    End Sub

    Public Overrides Sub Write(aoWriter As Xml.XmlWriter)

        aoWriter.WriteStartElement("Alignments")
        ' Read does not look at this version attribute.
        aoWriter.WriteAttributeString("Version", "1")


        MapVM.Write(aoWriter)


        aoWriter.WriteEndElement()
    End Sub

#End Region

End Class
