' Describes one pricing entry made of a comparison, a threshold, a base price and a linear flag.
' Each is a typed property held in a private PropertyCollection, which drives both change
' notification and XML storage. Each entry carries a string key that Write stores and Read
' restores. Entries sort by threshold, and the comparison decides ties.
Imports System.ComponentModel
Imports System.Xml
Imports Norrilia.Readers

Public NotInheritable Class SpecPricing
    Implements INotifyPropertyChanged
    Implements System.IComparable(Of SpecPricing)

#Region " Declarations "

    ''' <summary>
    ''' These values are the property IDs given to each typed property, and None is given to none of
    ''' them.
    ''' </summary>
    Private Enum eProperty
        None
        Comparison
        Threshold
        BasePrice
        IsLinear
    End Enum

#End Region ' Declarations

#Region " Events "

    ''' <summary>
    ''' Re-raises changes from the property collection with this entry as sender, so listeners see
    ''' the SpecPricing rather than the inner collection.
    ''' </summary>
    Private Sub OnPropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region ' Events

#Region " Fields "

    Private _Key As String
    Private ReadOnly _Properties As New LORDATIX.Properties.PropertyCollection()
    Private _Comparison As Comparison
    Private _BasePrice As LORDATIX.Properties.TGDouble
    Private _IsLinear As LORDATIX.Properties.TGBoolean
    Private _Threshold As LORDATIX.Properties.TGSingle

#End Region ' Fields

#Region " Properties "

    Public ReadOnly Property Key() As String
        Get
            Return _Key
        End Get
    End Property

    Private ReadOnly Property Properties() As LORDATIX.Properties.PropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    Public ReadOnly Property Comparison() As Comparison
        Get
            Return _Comparison
        End Get
    End Property

    Public ReadOnly Property BasePrice() As LORDATIX.Properties.TGDouble
        Get
            Return _BasePrice
        End Get
    End Property

    Public ReadOnly Property IsLinear() As LORDATIX.Properties.TGBoolean
        Get
            Return _IsLinear
        End Get
    End Property

    Public ReadOnly Property Threshold() As LORDATIX.Properties.TGSingle
        Get
            Return _Threshold
        End Get
    End Property

#End Region ' Properties

#Region " Methods/Functions "

    Friend Sub New()
        ' A new key is made for each instance. Read replaces it with the key stored in the file,
        ' when the file has one.
        _Key = Norrilia.Readers.ReaderUtils.CreateKey()

        _Comparison = New Comparison(eProperty.Comparison, "Comparison")
        Properties.Add(Comparison)

        _BasePrice = New LORDATIX.Properties.TGDouble(eProperty.BasePrice, "BasePrice")
        Properties.Add(BasePrice)

        _IsLinear = New LORDATIX.Properties.TGBoolean(eProperty.IsLinear, "IsLinear")
        Properties.Add(IsLinear)

        _Threshold = New LORDATIX.Properties.TGSingle(eProperty.Threshold, "Threshold")
        Properties.Add(Threshold)

        AddHandler Properties.PropertyChanged, AddressOf OnPropertyChanged
    End Sub

    Friend Sub Read(ByVal aoNavigator As Xml.XPath.XPathNavigator)
        Dim lsKey As String = aoNavigator.GetAttribute("Key", String.Empty)
        ' A missing or empty Key attribute leaves the key made in the constructor, so such an
        ' entry gets a new key each time it is loaded.
        If Not String.IsNullOrEmpty(lsKey) Then _Key = lsKey

        ' The collection's loader fills the properties, and the Version attribute that Write
        ' stores is not checked here.
        LORDATIX.Properties.PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    Friend Sub Write(ByVal aoWriter As Xml.XmlWriter)
        aoWriter.WriteAttributeString("Key", Key)

        aoWriter.WriteAttributeString("Version", "1")
        LORDATIX.Properties.PropertiesXmlWriter.Write(Properties, aoWriter)
    End Sub

    ''' <summary>
    ''' Sorts by threshold ascending, so a threshold of 10 comes before 20. A Nothing argument
    ''' yields -1, which places this entry first and skips the tie-break.
    ''' </summary>
    Public Function CompareTo(ByVal other As SpecPricing) As Integer Implements System.IComparable(Of SpecPricing).CompareTo
        Dim liResult As Integer
        If other Is Nothing Then
            liResult = -1
        Else
            liResult = Threshold.GetValue().CompareTo(other.Threshold.GetValue())
        End If

        ' On equal thresholds, GreaterOrEquals sorts first, then Greater, then Less, with
        ' LessOrEquals last. For example, Greater against LessOrEquals at 5 gives -1. A pair
        ' matching none of the branches stays at 0.
        If liResult = 0 Then
            Dim loThisComparison As eComparison = Comparison.GetValue()
            Dim loOtherComparison As eComparison = other.Comparison.GetValue()

            If loThisComparison <> loOtherComparison Then
                If loOtherComparison = eComparison.LessOrEquals Then
                    liResult = -1
                ElseIf loThisComparison = eComparison.LessOrEquals Then
                    liResult = 1
                ElseIf loOtherComparison = eComparison.Less Then
                    liResult = -1
                ElseIf loThisComparison = eComparison.Less Then
                    liResult = 1
                ElseIf loOtherComparison = eComparison.GreaterOrEquals Then
                    liResult = 1
                ElseIf loThisComparison = eComparison.GreaterOrEquals Then
                    liResult = -1
                ElseIf loOtherComparison = eComparison.Greater Then
                    liResult = 1
                ElseIf loThisComparison = eComparison.Greater Then
                    liResult = -1
                End If
            End If
        End If

        Return liResult
    End Function

#End Region ' Methods/Functions

End Class
