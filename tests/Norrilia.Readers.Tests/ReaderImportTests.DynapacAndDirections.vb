Imports System.IO
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports Xunit

''' <summary>Dynapac files without compaction meter data or with a UTM coordinate system line, and direction codes other than the two known ones.</summary>
Partial Public Class ReaderImportTests

    ''' <summary>Writes a copy of a sample whose lines aoChange edits.</summary>
    Private Function Changed(asName As String, aoChange As Action(Of List(Of String))) As String
        Dim oLines As New List(Of String)(File.ReadAllLines(Sample(asName)))
        aoChange(oLines)
        Dim sFile As String = Path.Combine(mTemp, asName)
        File.WriteAllLines(sFile, oLines)
        Return sFile
    End Function

    ''' <summary>A roller without compaction meter: no "Compaction Meter data:" header, or no column of that name.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DynapacFileWithoutCompactionMeterColumnImports(abNoHeader As Boolean)
        Dim sFile As String = Changed("passes.txt",
            Sub(l)
                If abNoHeader Then
                    l.RemoveRange(l.IndexOf("Compaction Meter data:"), 2)
                Else
                    l(l.IndexOf("Begin of data") - 1) = l(l.IndexOf("Begin of data") - 1).Replace(",CMV", ",Other")
                End If
            End Sub)
        AssertImported(Import(sFile), eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.IcmvSpeed, eUnit.KilometerPerHour, 3.5F)
    End Sub

    ''' <summary>A roller with compaction meter values but no amplitude or frequency column.</summary>
    <Fact>
    Public Sub DynapacFileWithoutAmplitudeAndFrequencyColumnsImports()
        Dim sFile As String = Changed("passes.txt",
            Sub(l)
                For I As Integer = 0 To l.Count - 1
                    l(I) = l(I).Replace(",Amplitude,Frequency", String.Empty).Replace(",0.8,30", String.Empty)
                Next
            End Sub)
        AssertImported(Import(sFile), eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.DynapacIcmv, eUnit.None, 42.0F)
    End Sub

    ''' <summary>The UTM zone and hemisphere of a coordinate system line without an EPSG code, with or without spaces before the letter and at the end.</summary>
    <Theory>
    <InlineData("UTM WGS84 - Zone: 13 N ", 32613)>
    <InlineData("UTM WGS84 - Zone: 13 S", 32713)>
    Public Sub DynapacUtmLineGivesItsZone(asLine As String, aiEPSG As Integer)
        Dim sFile As String = Changed("passes.txt", Sub(l) l(l.IndexOf("EPSG code, coordinate system:") + 1) = asLine)
        AssertImported(Import(sFile), eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.DynapacIcmv, eUnit.None, 42.0F,
                       Sub(f) Assert.Equal(aiEPSG, f.SpatialReference.WellKnownID))
    End Sub

    ''' <summary>A row whose direction is none of the two codes gets Unknown, so the later rows keep their own directions.</summary>
    <Theory>
    <InlineData("roller.pln", 14, 9, "")>
    <InlineData("roller.pln", 14, 9, "2")>
    <InlineData("topcon.csv", 2, 4, "2")>
    Public Sub UncodedDirectionKeepsTheDirectionsInLine(asName As String, aiRow As Integer, aiField As Integer, asValue As String)
        Dim sFile As String = Changed(asName,
            Sub(l)
                For Each oChange In {New With {.Row = aiRow, .Value = asValue}, New With {.Row = aiRow + 1, .Value = "1"}}
                    Dim asFields() As String = l(oChange.Row).Split(","c)
                    asFields(aiField) = oChange.Value
                    l(oChange.Row) = String.Join(",", asFields)
                Next
            End Sub)
        Dim oServers As New ServerCollection()
        Dim oServer As New TopconServer()
        oServer.SelectedSiteJSON.SetValue("{""id"":""1"",""name"":""Site"",""uuid"":""u"",""timeZone"":""Europe/Berlin"",""link"":[]}")
        oServer.TasksJSON.SetValue("{""tasks"":[]}")
        oServer.LayersJSON.SetValue("{""layers"":[]}")
        oServers.Add(oServer)

        ' The Topcon file needs its site and a system for its feet coordinates; the PLN file names its own.
        Dim oResult As FileImportResult = Import(sFile, oServers, If(asName = "topcon.csv", KnownSpatialReferences.FromUTMZoneID(32, eHemisphere.North), Nothing))

        Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.Exception?.ToString())
        Using oFile As DataFile = oResult.File
            Dim oDirections = DirectCast(oFile.DataSource(eDataSource.RollerDirection), RollerDirectionArray)
            Assert.Equal(New eRollerDirection() {eRollerDirection.Forward, eRollerDirection.Unknown, eRollerDirection.Reverse},
                         Enumerable.Range(0, oDirections.Length).Select(Function(i) CType(oDirections.GetValue(i), eRollerDirection)).ToArray())
        End Using
    End Sub

End Class
