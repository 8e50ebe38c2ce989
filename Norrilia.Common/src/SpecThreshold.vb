Imports System.Xml

Imports LORDATIX.Properties

''' <summary>
''' Defines the color and threshold to be applied for a certain range of data.
''' </summary>
Public NotInheritable Class SpecThreshold
  Implements ComponentModel.INotifyPropertyChanged
  Implements IComparable(Of SpecThreshold)

  Private Enum eProperty
    None
    Comparison
    Color
    Name
    Threshold
  End Enum

  Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
  Private _Key As String
  Private _Properties As PropertyCollection
  Private _Comparison As Comparison
  Private _Color As TGColor
  Private _Name As TGString
  Private _Threshold As TGSingle
  Private _AllowEvents As Boolean

  ''' <summary>
  ''' The unique key of this threshold.
  ''' </summary>
  Public ReadOnly Property Key As String
    Get
      Return _Key
    End Get
  End Property

  ''' <summary>
  ''' Collection of properties of this specification.
  ''' </summary>
  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return _Properties
    End Get
  End Property

  Public ReadOnly Property Comparison As Comparison
    Get
      Return _Comparison
    End Get
  End Property

  ''' <summary>
  ''' The color assigned to this specification.
  ''' </summary>
  Public ReadOnly Property Color As TGColor
    Get
      Return _Color
    End Get
  End Property

  ''' <summary>
  ''' The name to use for the legend when displaying data.
  ''' </summary>
  Public ReadOnly Property Name As TGString
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>
  ''' The threshold to check current against.
  ''' </summary>
  Public ReadOnly Property Threshold As TGSingle
    Get
      Return _Threshold
    End Get
  End Property

  ''' <summary>
  ''' Gets/sets if this item raise events.
  ''' </summary>
  Public Property AllowEvents As Boolean
    Get
      Return _AllowEvents
    End Get
    Set(ByVal value As Boolean)
      _AllowEvents = value
    End Set
  End Property

  ''' <summary>
  ''' With AllowEvents off, changes are not passed on, so an owning collection neither re-sorts nor
  ''' rebuilds its cache.
  ''' </summary>
  Private Sub OnPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
    If (AllowEvents) Then
      RaiseEvent PropertyChanged(Me, e)
    End If
  End Sub

  Friend Sub New()
    MyBase.New()
    AllowEvents = True
    _Properties = New PropertyCollection
    ' Each instance gets a new key here. Read replaces it with the key stored in the file, when
    ' the file has one.
    _Key = Readers.ReaderUtils.CreateKey()

    _Comparison = New Comparison(eProperty.Comparison, "Comparison")
    Properties.Add(Comparison)
    _Color = New TGColor(eProperty.Color, "Color")
    Properties.Add(Color)
    _Name = New TGString(eProperty.Name, "Name")
    Properties.Add(Name)
    _Threshold = New TGSingle(eProperty.Threshold, "Threshold")
    Properties.Add(Threshold)

    ' One handler covers all four properties added above.
    AddHandler Properties.PropertyChanged, AddressOf OnPropertyChanged
  End Sub

  Friend Sub Read(aoNavigator As XPath.XPathNavigator)
    Dim lsKey As String = aoNavigator.GetAttribute("Key", String.Empty)
    If Not String.IsNullOrEmpty(lsKey) Then _Key = lsKey

    PropertiesXmlReader.LoadData(Properties, aoNavigator)
  End Sub

  Friend Sub Write(aoWriter As XmlWriter)
    ' Attributes go first, because XmlWriter rejects attributes once element content has been
    ' written.
    aoWriter.WriteAttributeString("Key", Key)
    aoWriter.WriteAttributeString("Version", "1")
    PropertiesXmlWriter.Write(Properties, aoWriter)
  End Sub

  ''' <summary>
  ''' Orders by threshold value, ascending. On equal values the order is Gt, EqGt, any other
  ''' comparison, EqLt, Lt. For example, at 10 an EqGt item sorts before an Lt item.
  ''' </summary>
  Public Function CompareTo(ByVal other As SpecThreshold) As Integer Implements IComparable(Of SpecThreshold).CompareTo
    Dim liComp As Integer
    'Numeric definition overrides the sort order.
    If other Is Nothing Then
      ' A Nothing item sorts after this one.
      liComp = -1
    Else
      liComp = Threshold.GetValue.CompareTo(other.Threshold.GetValue)
    End If

    If (liComp = 0) Then
      Dim liComparison As Readers.eComparison
      Dim liOtherComparison As Readers.eComparison
      liComparison = Comparison.GetValue
      ' other cannot be Nothing here, since liComp is 0 only after a value comparison.
      liOtherComparison = other.Comparison.GetValue
      If (liComparison <> liOtherComparison) Then
        If (liOtherComparison = Readers.eComparison.Lt) Then
          liComp = -1
        ElseIf (liComparison = Readers.eComparison.Lt) Then
          liComp = 1
        ElseIf (liOtherComparison = Readers.eComparison.EqLt) Then
          liComp = -1
        ElseIf (liComparison = Readers.eComparison.EqLt) Then
          liComp = 1
        ElseIf (liOtherComparison = Readers.eComparison.Gt) Then
          liComp = 1
        ElseIf (liComparison = Readers.eComparison.Gt) Then
          liComp = -1
        ElseIf (liOtherComparison = Readers.eComparison.EqGt) Then
          liComp = 1
        ElseIf (liComparison = Readers.eComparison.EqGt) Then
          liComp = -1
        End If
      End If
    End If

    Return liComp
  End Function

End Class
