''' <summary>
''' File import result item.
''' </summary>
Public NotInheritable Class FileImportResult


#Region "Constructor"

  ''' <summary>
  ''' ErrorDetails starts as an empty string rather than Nothing, so a result that never failed
  ''' still carries a usable string.
  ''' </summary>
  Public Sub New()
    Me.ErrorDetails = String.Empty
  End Sub

#End Region 'Constructor


#Region "Properties"

  Public Property Filename As String
  Public Property FriendlyName As String

  Public Property NumDataFound As Int32
  Public Property NumImported As Int32
  Public Property NumDuplicates As Int32
  Public Property ErrorDetails As String

  ''' <summary>
  ''' Raw data file.
  ''' </summary>
  Public Property File As DataFile

  Public Property Result As eFileImportResult

  Public Property FirstNorthing As Double
  Public Property FirstEasting As Double


  Public Property SpatialReference As LORDATIX.GeoFramework.SpatialReferenceSystem


#End Region 'Properties


#Region "Computed Properties"

  Public ReadOnly Property NumInvalidCoordinates As Int32
    Get
      ' Records that were found but not imported are counted as invalid coordinates; for example,
      ' 100 found and 90 imported gives 10.
      Return Me.NumDataFound - Me.NumImported
    End Get
  End Property

  Public ReadOnly Property NumAdded As Int32
    Get
      ' Both invalid and duplicate records are subtracted from the found count; for example, 100
      ' found, 90 imported and 5 duplicates gives 100 - 10 - 5 = 85.
      Return Me.NumDataFound - Me.NumInvalidCoordinates - Me.NumDuplicates
    End Get
  End Property

#End Region 'Computed Properties

  Private moException As Exception
  ''' <summary>
  ''' Anyone can read this, but only code in the same assembly can set it.
  ''' </summary>
  Public Property Exception As Exception
    Get
      Return moException
    End Get
    Friend Set(value As Exception)
      moException = value
    End Set
  End Property

End Class
