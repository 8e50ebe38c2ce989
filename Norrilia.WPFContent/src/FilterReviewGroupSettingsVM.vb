' A view model that holds the editable settings of one filter review group: comments, the group
' name, an inclusion range and an exclusion range, and an exclusion type choice. Each range has a
' start and a stop, and each end is given as station text plus northing and easting numbers. Every
' setter sends its backing field, the new value and the property's name to the inherited Set. The
' constructor records only Key and Model from the given group. It copies none of the group's other
' values into the editable properties.
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win

Imports Norrilia.Common

Public NotInheritable Class FilterReviewGroupSettingsVM : Inherits LORDATIX.ObservableObject

  ''' <summary>
  ''' String fields start as empty strings rather than Nothing, so a freshly built instance shows
  ''' blank text.
  ''' </summary>
  Private mComments As String = ""
  Private mGroupName As String = ""
  Private mInclusionStartStation As String = ""
  ''' <summary>
  ''' Double fields have no initializer and start at 0, so an unset coordinate reads the same as a
  ''' real zero.
  ''' </summary>
  Private mInclusionStartNorthing As Double
  Private mInclusionStartEasting As Double
  Private mInclusionStopStation As String = ""
  Private mInclusionStopNorthing As Double
  Private mInclusionStopEasting As Double
  Private mExclusionStartStation As String = ""
  Private mExclusionStartNorthing As Double
  Private mExclusionStartEasting As Double
  Private mExclusionStopStation As String = ""
  Private mExclusionStopNorthing As Double
  Private mExclusionStopEasting As Double
  ''' <summary>
  ''' Starts as Nothing; no default exclusion type is chosen here.
  ''' </summary>
  Private mExclusionType As ListItem(Of ExclusionTypeValue)

  ''' <summary>
  ''' Read-only auto property; the constructor writes its backing field _Key, and nothing else here
  ''' changes it.
  ''' </summary>
  Public ReadOnly Property Key As String = ""
  ''' <summary>
  ''' Friend scope limits the wrapped group to code in the same assembly; it is stored exactly as
  ''' passed to the constructor.
  ''' </summary>
  Friend ReadOnly Property Model As FilterReviewGroup

  Public Property Comments As String
    Get
      Return mComments
    End Get
    Set(value As String)
      ' The property name is passed as a literal string that the compiler does not check, so
      ' renaming a property means editing this string to match.
      MyBase.Set(mComments, value, "Comments")
    End Set
  End Property

  Public Property GroupName As String
    Get
      Return mGroupName
    End Get
    Set(value As String)
      MyBase.Set(mGroupName, value, "GroupName")
    End Set
  End Property

  ''' <summary>
  ''' Station text and its northing and easting are separate properties, and nothing here keeps them
  ''' consistent with each other.
  ''' </summary>
  Public Property InclusionStartStation As String
    Get
      Return mInclusionStartStation
    End Get
    Set(value As String)
      MyBase.Set(mInclusionStartStation, value, "InclusionStartStation")
    End Set
  End Property

  Public Property InclusionStartNorthing As Double
    Get
      Return mInclusionStartNorthing
    End Get
    Set(value As Double)
      MyBase.Set(mInclusionStartNorthing, value, "InclusionStartNorthing")
    End Set
  End Property

  Public Property InclusionStartEasting As Double
    Get
      Return mInclusionStartEasting
    End Get
    Set(value As Double)
      MyBase.Set(mInclusionStartEasting, value, "InclusionStartEasting")
    End Set
  End Property

  Public Property InclusionStopStation As String
    Get
      Return mInclusionStopStation
    End Get
    Set(value As String)
      MyBase.Set(mInclusionStopStation, value, "InclusionStopStation")
    End Set
  End Property

  Public Property InclusionStopNorthing As Double
    Get
      Return mInclusionStopNorthing
    End Get
    Set(value As Double)
      MyBase.Set(mInclusionStopNorthing, value, "InclusionStopNorthing")
    End Set
  End Property

  Public Property InclusionStopEasting As Double
    Get
      Return mInclusionStopEasting
    End Get
    Set(value As Double)
      MyBase.Set(mInclusionStopEasting, value, "InclusionStopEasting")
    End Set
  End Property

  ''' <summary>
  ''' The exclusion block mirrors the inclusion block field for field, with the same defaults.
  ''' </summary>
  Public Property ExclusionStartStation As String
    Get
      Return mExclusionStartStation
    End Get
    Set(value As String)
      MyBase.Set(mExclusionStartStation, value, "ExclusionStartStation")
    End Set
  End Property

  Public Property ExclusionStartNorthing As Double
    Get
      Return mExclusionStartNorthing
    End Get
    Set(value As Double)
      MyBase.Set(mExclusionStartNorthing, value, "ExclusionStartNorthing")
    End Set
  End Property

  Public Property ExclusionStartEasting As Double
    Get
      Return mExclusionStartEasting
    End Get
    Set(value As Double)
      MyBase.Set(mExclusionStartEasting, value, "ExclusionStartEasting")
    End Set
  End Property

  Public Property ExclusionStopStation As String
    Get
      Return mExclusionStopStation
    End Get
    Set(value As String)
      MyBase.Set(mExclusionStopStation, value, "ExclusionStopStation")
    End Set
  End Property

  Public Property ExclusionStopNorthing As Double
    Get
      Return mExclusionStopNorthing
    End Get
    Set(value As Double)
      MyBase.Set(mExclusionStopNorthing, value, "ExclusionStopNorthing")
    End Set
  End Property

  Public Property ExclusionStopEasting As Double
    Get
      Return mExclusionStopEasting
    End Get
    Set(value As Double)
      MyBase.Set(mExclusionStopEasting, value, "ExclusionStopEasting")
    End Set
  End Property

  ''' <summary>
  ''' Holds the choice wrapped in a ListItem rather than the bare ExclusionTypeValue.
  ''' </summary>
  Public Property ExclusionType As ListItem(Of ExclusionTypeValue)
    Get
      Return mExclusionType
    End Get
    Set(value As ListItem(Of ExclusionTypeValue))
      MyBase.Set(mExclusionType, value, "ExclusionType")
    End Set
  End Property

  ''' <summary>
  ''' aoModel must not be Nothing, because its Key is read first. Only Key and Model are set here,
  ''' so the settings properties keep their defaults until a caller fills them.
  ''' </summary>
  Friend Sub New(aoModel As FilterReviewGroup)
    _Key = aoModel.Key
    _Model = aoModel
  End Sub

End Class
