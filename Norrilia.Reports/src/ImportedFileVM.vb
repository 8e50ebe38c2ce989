Imports Norrilia.Readers
Imports Norrilia.Common

''' <summary>
''' A read-only snapshot of an ImportedFile taken at construction; later changes to the file are not
''' reflected.
''' </summary>
Public NotInheritable Class ImportedFileVM

    ''' <summary>
    ''' Copies each value from aoFile once, so aoFile must not be Nothing: the first member access
    ''' would throw a NullReferenceException. Most values are read through GetValue; Key is read
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal aoFile As ImportedFile)
        _Key = aoFile.Key
        _Name = aoFile.Name.GetValue
        _MachineCategory = aoFile.MachineCategory.GetValue
        ' MachineType is the text form of MachineCategory, not a separate value.
        _MachineType = aoFile.MachineCategory.ToString
        If aoFile.IsDirectDownload.GetValue Then
            ' Fixed strings, not taken from Strings, so they are not localized.
            _Source = "Direct"
        Else
            _Source = "Manual"
        End If
        ' Integer division gives whole kilobytes, rounded down, so 1023 bytes shows as 0.
        _Size = aoFile.Size.GetValue \ 1024
        _TimeImported = aoFile.TimeImported.GetValue
        _NumDataFound = aoFile.NumDataFound.GetValue
        ' NumInvalidCoordinates and NumAdded are assigned directly, without GetValue, unlike the
        ' other counts.
        _NumInvalidCoordinates = aoFile.NumInvalidCoordinates
        _NumDataDuplicates = aoFile.NumDataDuplicates.GetValue
        _NumAdded = aoFile.NumAdded
    End Sub

    ''' <summary>
    ''' Fields are set only in the constructor, and no property has a setter, so each value stays
    ''' fixed for the object's life.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property
    Private _Key As String

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Private _Name As String

    Public ReadOnly Property MachineCategory As eMachineCategory
        Get
            Return _MachineCategory
        End Get
    End Property
    Private _MachineCategory As eMachineCategory

    Public ReadOnly Property MachineType As String
        Get
            Return _MachineType
        End Get
    End Property
    Private _MachineType As String

    ''' <summary>
    ''' Always either "Direct" or "Manual", chosen by IsDirectDownload in the constructor.
    ''' </summary>
    Public ReadOnly Property Source As String
        Get
            Return _Source
        End Get
    End Property
    Private _Source As String

    ''' <summary>
    ''' Whole kilobytes, not bytes, so a 3000-byte file reads as 2.
    ''' </summary>
    Public ReadOnly Property Size As Integer
        Get
            Return _Size
        End Get
    End Property
    Private _Size As Integer

    Public ReadOnly Property TimeImported As Date
        Get
            Return _TimeImported
        End Get
    End Property
    Private _TimeImported As Date

    ''' <summary>
    ''' The counts are copied as given and none is derived here, so NumAdded is not computed from
    ''' NumDataFound, duplicates or invalid coordinates.
    ''' </summary>
    Public ReadOnly Property NumDataFound As Integer
        Get
            Return _NumDataFound
        End Get
    End Property
    Private _NumDataFound As Integer

    Public ReadOnly Property NumInvalidCoordinates As Integer
        Get
            Return _NumInvalidCoordinates
        End Get
    End Property
    Private _NumInvalidCoordinates As Integer

    Public ReadOnly Property NumDataDuplicates As Integer
        Get
            Return _NumDataDuplicates
        End Get
    End Property
    Private _NumDataDuplicates As Integer

    Public ReadOnly Property NumAdded As Integer
        Get
            Return _NumAdded
        End Get
    End Property
    Private _NumAdded As Integer

End Class
