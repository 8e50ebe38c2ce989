Imports System.IO
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Xunit

Public Class AlignmentHeaderTests

  ''' <summary>
  ''' The New Alignments dialog reads the first file's headers as NewAlignmentsVM does: a .pln file
  ''' gives bare coordinates, so the coordinate system and the unit are left to the user.
  ''' </summary>
  <Fact>
  Public Sub PlnHeadersLeaveSystemAndUnitToTheUser()
    Using oManager As New FileSourceManagerAlignment({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "road.pln")})
      Dim oReader = TryCast(oManager.CreateReader(0), AlignmentReaderBase)
      Dim oParameters = oReader.ParseHeaders(oManager, 0)
      Assert.Null(oParameters.SpatialReference)
      Assert.Equal(eUnit.UNKNOWN, oParameters.DistanceUnit)
      Assert.True(oParameters.DistanceUnitRequired)
    End Using
  End Sub

End Class
