' Extends the data spec with a list of pass-count targets that starts empty and is filled
' elsewhere. Changes to items in that list are forwarded like the base children's, and
' HasActiveTargets also counts any active pass target. Unit setting repeats the base steps, while
' reading and writing run the base version first; all three then cover the pass targets.
Imports LORDATIX.Collections
Imports Norrilia.Readers

''' <summary>Contains coverage and quality control targets for one device type.</summary>
Public Class DataSpecIcmv
    Inherits DataSpec

    Private _PassTargets As ObservableItemCollection(Of SpecTargetCompactor)

    Public Overrides ReadOnly Property HasActiveTargets() As Boolean
        Get
            Return (MyBase.HasActiveTargets OrElse Me.PassTargets.Any(Function(item) item.IsActive))
        End Get
    End Property

    Public ReadOnly Property PassTargets() As ObservableItemCollection(Of SpecTargetCompactor)
        Get
            Return _PassTargets
        End Get
    End Property

    Friend Sub New(ByVal aiKey As eDataSource)
        MyBase.New(aiKey, True)

        _PassTargets = New ObservableItemCollection(Of SpecTargetCompactor)
        AddHandler Me.PassTargets.ItemPropertyChanged, AddressOf PassTargetsItemChangedHandler
    End Sub

    Private Sub PassTargetsItemChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Me.OnPropertyChanged(Nothing)
    End Sub

    Friend Overrides Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        Dim eUnit As LORDATIX.Units.eUnit

        ' Repeats the base conversion instead of calling it, then gives every pass target the same
        ' unit.
        If aoUnits.Units.TryGetValue(Me.Key, eUnit) Then
            Me.Overall.SetUnitSystem(eUnit)
            Me.QualityControl?.SetUnitSystem(eUnit)

            For Each oSpecTarget In Me.PassTargets
                oSpecTarget.SetUnitSystem(eUnit)
            Next
        End If
    End Sub

    Friend Overrides Sub Read(ByVal aoNavigator As System.Xml.XPath.XPathNavigator)
        Dim oSpecTargetNav As System.Xml.XPath.XPathNavigator

        MyBase.Read(aoNavigator)

        ' Only pass targets already in the list are read; each finds its node by PassCount, so
        ' PassCount 3 selects PassTargets/SpecTarget[Property[@Name='PassCount']/Value=3]. A
        ' target with no matching node keeps its state, and a matched one is enabled after
        ' reading.
        For Each oSpecTarget In Me.PassTargets
            ' InvariantCulture keeps the number in the XPath free of culture-specific formatting.
            oSpecTargetNav = aoNavigator.SelectSingleNode(String.Format(System.Globalization.CultureInfo.InvariantCulture, "PassTargets/SpecTarget[Property[@Name='PassCount']/Value={0}]", oSpecTarget.PassCount))
            If oSpecTargetNav IsNot Nothing Then
                oSpecTarget?.Read(oSpecTargetNav)
                oSpecTarget.IsEnabled.SetValue(True)
            End If
        Next

    End Sub

    Friend Overrides Sub Write(ByVal aoWriter As System.Xml.XmlWriter)

        'Save coverage targets
        MyBase.Write(aoWriter)

        ' Each pass target gets its own SpecTarget element after the base sections, the shape Read
        ' searches for.
        aoWriter.WriteStartElement("PassTargets")
        For Each oSpecTarget In Me.PassTargets
            aoWriter.WriteStartElement("SpecTarget")
            oSpecTarget.Write(aoWriter)
            aoWriter.WriteEndElement()
        Next
        aoWriter.WriteEndElement()

    End Sub

End Class
