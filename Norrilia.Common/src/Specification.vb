''' <summary>
''' Owns the DataSpec objects, one per data source, and reads, writes and converts them as one Spec
''' element. Read never adds or removes specs: it finds existing ones by source through TryGetValue
''' and lets each one read its own part, in the layout that the Version attribute selects. Write
''' always emits version 3, and SetUnitSystem hands the units to every spec.
''' </summary>
Public NotInheritable Class Specification

#Region " Fields "

    Private _DataSpecifications As New LORDATIX.Collections.ObservableItemCollection(Of DataSpec)

#End Region ' Fields

#Region " Properties "

    Public ReadOnly Property DataSpecifications() As LORDATIX.Collections.ObservableItemCollection(Of DataSpec)
        Get
            Return _DataSpecifications
        End Get
    End Property

#End Region ' Properties

#Region " Methods/Functions "

    Friend Sub New()

    End Sub

    Friend Sub Read(ByVal aoNavigator As Xml.XPath.XPathNavigator)
        Dim loDataType As Norrilia.Readers.eDataSource
        Dim loChildNavigator As Xml.XPath.XPathNavigator = aoNavigator.SelectSingleNode("@Version")
        Dim liVersion As Integer = If(loChildNavigator IsNot Nothing, loChildNavigator.ValueAsInt, 0)
        Dim loSpec As DataSpec = Nothing

        ' In version 3 the source is held in each DataSpec's own Key attribute, which Write stores
        ' as the enum's decimal number. Enum.TryParse accepts numeric text as well as member
        ' names.
        If liVersion = 3 Then
            For Each loChildNavigator In aoNavigator.Select("DataSpecs/DataSpec")
                ' An entry is skipped without error when its key does not parse or its source has
                ' no spec in the collection.
                If [Enum].TryParse(loChildNavigator.SelectSingleNode("@Key").Value, loDataType) Then
                    If TryGetValue(loDataType, loSpec) Then
                        loSpec.Read(loChildNavigator)
                    End If
                End If
            Next loChildNavigator
        ElseIf liVersion = 2 Then
            ' Version 2 uses the same DataSpec elements, but the source key sits on the nested
            ' SpecTarget.
            For Each loChildNavigator In aoNavigator.Select("DataSpecs/DataSpec")
                If [Enum].TryParse(loChildNavigator.SelectSingleNode("SpecTarget/@Key").Value, loDataType) Then
                    If TryGetValue(loDataType, loSpec) Then
                        loSpec.Read(loChildNavigator)
                    End If
                End If
            Next loChildNavigator
        Else
            ' Any other version, including a missing attribute read as 0, has only
            ' Targets/SpecTarget entries, so only Overall is filled.
            For Each loChildNavigator In aoNavigator.Select("Targets/SpecTarget")
                If [Enum].TryParse(loChildNavigator.SelectSingleNode("@Key").Value, loDataType) Then
                    If TryGetValue(loDataType, loSpec) Then
                        loSpec.Overall.Read(loChildNavigator)
                    End If
                End If
            Next

        End If
    End Sub

    Friend Sub Write(ByVal aoWriter As Xml.XmlWriter)
        aoWriter.WriteStartElement("Spec")
        aoWriter.WriteAttributeString("Version", "3")

        aoWriter.WriteStartElement("DataSpecs")
        For Each loSpec As DataSpec In DataSpecifications
            aoWriter.WriteStartElement("DataSpec")
            aoWriter.WriteAttributeString("Version", "3")
            aoWriter.WriteAttributeString("Key", loSpec.Key.ToString("d"))
            loSpec.Write(aoWriter)
            aoWriter.WriteEndElement()
        Next loSpec
        aoWriter.WriteEndElement()

        aoWriter.WriteEndElement()
    End Sub

    Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        For Each loDataSpec As DataSpec In DataSpecifications
            loDataSpec.SetUnitSystem(aoUnits)
        Next loDataSpec
    End Sub

    ''' <summary>
    ''' SingleOrDefault assumes at most one spec per source and throws if two match. The result is
    ''' false both when nothing matches and when the match is not a T, for example asking for
    ''' DataSpecTemperature under a source held by another DataSpec type.
    ''' </summary>
    Public Function TryGetValue(Of T As DataSpec)(ByVal aiData As Norrilia.Readers.eDataSource, ByRef aoValue As T) As Boolean
        Dim loDataSpec As DataSpec = DataSpecifications.SingleOrDefault(Function(item) item.Key = aiData)
        aoValue = TryCast(loDataSpec, T)
        Return aoValue IsNot Nothing
    End Function

#End Region ' Methods/Functions

End Class
