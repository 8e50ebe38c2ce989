Imports System.IO
Imports System.Threading
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Zip
Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports TaggedDataStorage
Imports Xunit

''' <summary>
''' Imports small hand-made files the way the program does: FileSourceManagerDataFile picks the
''' reader, the reader guesses the settings and imports the file into a DataFile.
''' </summary>
Public Class ReaderImportTests
    Implements IDisposable

    Private ReadOnly mTemp As String = Path.Combine(Path.GetTempPath(), "readers-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(mTemp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mTemp, True)
    End Sub

    Private Shared Function Sample(asName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asName)
    End Function

    ''' <summary>Runs one file through the manager and its reader.</summary>
    Private Function Import(asFile As String) As FileImportResult
        Dim oTables As New LookupTables()
        For Each iTable As eLookupTable In {eLookupTable.Machine, eLookupTable.DesignName}
            oTables.Add(iTable, New DynamicTable(CInt(iTable)), False)
        Next
        Using oManager As New FileSourceManagerDataFile({asFile}, mTemp, New ServerCollection()) With {.LookupTables = oTables, .MappingPath = mTemp}
            oManager.DetermineFileTypes()
            Dim oReader = DirectCast(oManager.CreateReader(0), DataFileReaderBase)
            Assert.NotNull(oReader)
            Dim oSettings As FileInitialization = oReader.CreateImportSettings(oManager, oManager.FileSources(0))
            oSettings.DrumWidth.SetValue(2.0F, eUnit.Meter)
            Dim oResult As New FileImportResult()
            oReader.ImportData(oManager, 0, oSettings, oResult, CancellationToken.None)
            Return oResult
        End Using
    End Function

    Private Function Copy(asName As String, asTarget As String) As String
        Dim sPath As String = Path.Combine(mTemp, asTarget)
        File.Copy(Sample(asName), sPath)
        Return sPath
    End Function

    <Theory>
    <InlineData("roller.csvr", "", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, 80.0F)>
    <InlineData("ic.csv", "", eMachineCategory.Compactor, eCoverageType.RawData, 2, eDataSource.CcvIcmv, 25.0F)>
    <InlineData("roller.csvr", ".zip", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, 80.0F)>
    <InlineData("roller.csvr", ".gz", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, 80.0F)>
    <InlineData("roller.csvr", ".vetaimport", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, 80.0F)>
    Public Sub ImportsSampleFile(asName As String, asWrapper As String, aiCategory As eMachineCategory, aiCoverage As eCoverageType,
                                 aiRows As Integer, aiIcmv As eDataSource, afFirstIcmv As Single)
        Dim sFile As String = Copy(asName, asName)
        Select Case asWrapper
            Case ".gz"
                Using oOut As New GZipOutputStream(File.Create(sFile & ".gz")), oIn = File.OpenRead(sFile)
                    oIn.CopyTo(oOut)
                End Using
                sFile &= ".gz"
            Case ".zip", ".vetaimport"
                Dim sArchive As String = Path.ChangeExtension(sFile, asWrapper)
                Using oZip As New ZipOutputStream(File.Create(sArchive))
                    ' The import archive carries the program's own password.
                    If asWrapper = ".vetaimport" Then oZip.Password = "<VETAIMPORT_ARCHIVE_PASSWORD>"
                    oZip.PutNextEntry(New ZipEntry(asName))
                    Dim abData() As Byte = File.ReadAllBytes(sFile)
                    oZip.Write(abData, 0, abData.Length)
                End Using
                sFile = sArchive
        End Select

        Dim oResult As FileImportResult = Import(sFile)

        Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.Exception?.ToString())
        Using oFile As DataFile = oResult.File
            Assert.Equal(aiCategory, oFile.MachineCategory.GetValue())
            Assert.Equal(aiCoverage, oFile.CoverageType.GetValue())
            Assert.Equal(aiRows, oFile.Timestamp.Length)
            Assert.Equal(afFirstIcmv, oFile.DataSourceAsSingle(aiIcmv).GetValues()(0))
            Assert.True(oFile.Northing.GetValues()(0) > 4000000.0, "northing in metres")
        End Using
    End Sub

    <Fact>
    Public Sub BomagFileWithoutRequiredColumnIsRejected()
        Dim sFile As String = Path.Combine(mTemp, "broken.csvr")
        ' The "Jump" column is required.
        File.WriteAllLines(sFile, File.ReadAllLines(Sample("roller.csvr"), Text.Encoding.GetEncoding(1252)).Select(Function(l) l.Replace("""Jump"",", """Hop"",")), Text.Encoding.GetEncoding(1252))
        Dim oResult As FileImportResult = Import(sFile)
        Assert.Equal(eFileImportResult.InvalidFile, oResult.Result)
        Assert.Null(oResult.File)
    End Sub

    <Fact>
    Public Sub ImportsTaggedDataFileWrittenByTaggedDataStorage()
        Dim sFile As String = Path.Combine(mTemp, "track.tds")
        Using oWriter As New Writer(sFile)
            oWriter.WriteFileHeaders()
            oWriter.WriteDataBlock("machine-name", 1S, "Roller 7")
            oWriter.WriteHeaderString("[data-headers]")
            oWriter.WriteDataBlockForLog("timestamp", 10S, UnitID.None, TdsDataTypeID.TdsTimestamp)
            oWriter.WriteDataBlockForLog("latitude", 11S, UnitID.Degree, TdsDataTypeID.TdsDouble)
            oWriter.WriteDataBlockForLog("longitude", 12S, UnitID.Degree, TdsDataTypeID.TdsDouble)
            oWriter.WriteDataBlockForLog("speed", 13S, UnitID.KilometersPerHour, TdsDataTypeID.TdsSingle)
            oWriter.WriteHeaderString("[data-source]")
            oWriter.WriteDataBlock("measurement-name", 20S, "CCV")
            oWriter.WriteDataBlockForLog("CCV", 21S, UnitID.None, TdsDataTypeID.TdsSingle)
            oWriter.WriteHeaderString("[log-data]")
            For I As Integer = 0 To 2
                oWriter.WriteValueBlock(10S, New DateTime(2024, 5, 1, 12, 0, I))
                oWriter.WriteValueBlock(11S, 45.0 + I * 0.00001)
                oWriter.WriteValueBlock(12S, -93.0)
                oWriter.WriteValueBlock(13S, 3.6F)
                oWriter.WriteValueBlock(21S, 20.0F + I)
            Next
        End Using

        Dim oResult As FileImportResult = Import(sFile)

        Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.Exception?.ToString())
        Using oFile As DataFile = oResult.File
            Assert.Equal(eMachineCategory.Compactor, oFile.MachineCategory.GetValue())
            Assert.Equal(3, oFile.Timestamp.Length)
            Assert.Equal(New Single() {20, 21, 22}, oFile.DataSourceAsSingle(eDataSource.CcvIcmv).GetValues())
            Assert.InRange(oFile.Northing.GetValues()(2) - oFile.Northing.GetValues()(0), 2.0, 2.5)
        End Using
    End Sub

End Class
