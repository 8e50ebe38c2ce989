' Transforms one data channel at a chosen set of sample indexes using the selected formula. Every
' setting is a typed item in a property collection. A change to any item is re-raised on this
' object and runs Validate, which keeps IsValid in step with the function type. Matches compares
' two filters on only the settings that affect the output. Calculate reads the channel from a view
' and overwrites the matched entries. CopyTo clones the settings by writing XML and reading it
' back into another filter.
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports LORDATIX.Collections
Imports System.IO
Imports System.Text
Imports Norrilia.Readers

''' <summary>
''' Rescales one data channel with the selected linear or exponential function and clamps the
''' result to 0–100. All settings live in the property collection under the eProperty IDs and are
''' saved as a "Filter" element.
''' </summary>
Public NotInheritable Class FunctionFilter
    Inherits LORDATIX.ObservableObject
    Implements IFilterValid, IKey(Of String)

    Private ReadOnly Property Properties As New PropertyCollection()

    Private msKey As String
    ''' <summary>
    ''' Starts False and only Validate sets it, so a new filter reports invalid until an item
    ''' changes or Read runs.
    ''' </summary>
    Private mIsValid As Boolean

#Region "Enums"
    Private Enum eProperty As Integer ' PROPERTYORDER. DO NOT REORDER.
        Name = 1
        IsApplicable = 2
        IsSelected = 3
        Variable = 4
        SelectedFunctionType = 5
        LinearM = 6
        LinearB = 7
        ExponentialA = 8
        ExponentialB = 9
        '...insert new IDs here (in order) and update MaxPropertyID in PropertiesXMLReader.vb
    End Enum
#End Region

#Region "Properties"
    Public Property Key As String Implements IKey(Of String).Key
        Get
            Return msKey
        End Get
        Private Set(value As String)
            msKey = value
        End Set
    End Property

    Public Property IsValid As Boolean Implements IFilterValid.IsValid
        Get
            Return mIsValid
        End Get
        Private Set(value As Boolean)
            ' An unchanged value is ignored. With AllowEvents on, the change goes through the base
            ' Set helper under the name IsValid; with it off, as during Read, the field is
            ' assigned directly.
            If mIsValid <> value Then
                If Me.AllowEvents Then
                    Me.[Set](Of Boolean)(mIsValid, value, "IsValid")
                    Return
                End If
                mIsValid = value
            End If
        End Set
    End Property

    Public ReadOnly Property Variable As FilterVariable
        Get
            Return Me.Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
        End Get
    End Property

    Public ReadOnly Property Name As TGString
        Get
            Return Me.Properties.ItemAsString(eProperty.Name)
        End Get
    End Property

    Public ReadOnly Property SelectedFunctionType As FunctionTypeProperty
        Get
            Return Me.Properties.ItemAs(Of FunctionTypeProperty)(eProperty.SelectedFunctionType)
        End Get
    End Property

    Public ReadOnly Property LinearM As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.LinearM)
        End Get
    End Property

    Public ReadOnly Property LinearB As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.LinearB)
        End Get
    End Property

    Public ReadOnly Property ExponentialA As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.ExponentialA)
        End Get
    End Property

    Public ReadOnly Property ExponentialB As TGSingle
        Get
            Return Me.Properties.ItemAsSingle(eProperty.ExponentialB)
        End Get
    End Property

#End Region

#Region "Define Members"
    Sub New()
        Me.Key = ReaderUtils.CreateKey()

        ' Notifications are off while items are added and the default type is set, and the handler
        ' is attached only after they come back on, so building the filter neither re-raises
        ' changes nor runs Validate.
        Me.Properties.AllowNotifications = False

        Me.Properties.Add(eProperty.Name, eProperty.Name.ToString(), eDataType.TGString)
        Me.Properties.Add(eProperty.IsApplicable, eProperty.IsApplicable.ToString(), eDataType.TGBoolean)
        Me.Properties.Add(eProperty.IsSelected, eProperty.IsSelected.ToString(), eDataType.TGBoolean)

        Me.Properties.Add(eProperty.LinearM, eProperty.LinearM.ToString(), eDataType.TGSingle)
        Me.Properties.Add(eProperty.LinearB, eProperty.LinearB.ToString(), eDataType.TGSingle)
        Me.Properties.Add(eProperty.ExponentialA, eProperty.ExponentialA.ToString(), eDataType.TGSingle)
        Me.Properties.Add(eProperty.ExponentialB, eProperty.ExponentialB.ToString(), eDataType.TGSingle)

        Me.Properties.Add(New FilterVariable(eProperty.Variable, eProperty.Variable.ToString))
        Me.Properties.Add(New FunctionTypeProperty(eProperty.SelectedFunctionType, eProperty.SelectedFunctionType.ToString))
        ' New filters default to the linear formula.
        Me.SelectedFunctionType.SetValue(FunctionType.Linear)

        Me.Properties.AllowNotifications = True
        AddHandler Me.Properties.PropertyChanged, AddressOf Me.Properties_PropertyChanged
    End Sub

    ''' <summary>
    ''' Re-raises each item change under its own name on this object, then revalidates for any name
    ''' other than IsValid.
    ''' </summary>
    Private Sub Properties_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Me.RaisePropertyChanged(e.PropertyName)
        If e.PropertyName <> "IsValid" Then Me.Validate()
    End Sub

    Public Sub Validate()
        ' Valid exactly when a type other than None is selected; the coefficients are not checked.
        Me.IsValid = Me.SelectedFunctionType.GetValue() <> FunctionType.None
    End Sub

#End Region

#Region "Filtering"

    ''' <summary>
    ''' True when both filters use the same variable and function type and agree on the coefficients
    ''' of that type only. Two linear filters with equal M and B match whatever their exponential A
    ''' and B are; for a type with no coefficients, variable and type alone decide.
    ''' </summary>
    Friend Function Matches(aoComparison As FunctionFilter) As Boolean
        If aoComparison Is Nothing Then Return False
        If Me.Variable.GetValue <> aoComparison.Variable.GetValue() Then Return False
        If Me.SelectedFunctionType.GetValue() <> aoComparison.SelectedFunctionType.GetValue() Then Return False

        Select Case Me.SelectedFunctionType.GetValue()
            Case FunctionType.Linear
                If Not Me.LinearB.ValueMatches(aoComparison.LinearB) Then Return False
                If Not Me.LinearM.ValueMatches(aoComparison.LinearM) Then Return False
                Return True
            Case FunctionType.Exponential
                If Not Me.ExponentialA.ValueMatches(aoComparison.ExponentialA) Then Return False
                If Not Me.ExponentialB.ValueMatches(aoComparison.ExponentialB) Then Return False
                Return True
            Case Else
                Return True
        End Select
    End Function

#End Region

#Region "Functions"

    Friend Function Calculate(aoView As MachineDataView, aoMatchedIndexes As FixedList(Of Integer)) As Single()
        ' With no matched indexes the result is an empty array, not the raw channel.
        If aoMatchedIndexes.Count = 0 Then Return System.Array.Empty(Of Single)()

        Dim loResult As Single()
        ' Item1 holds the channel's Single values, and the formula writes its results back into
        ' this same array.
        loResult = aoView.GetDataSingle(Me.Variable.ToDataSource()).Item1

        ' Every type other than Exponential, None included, takes the linear formula.
        If Me.SelectedFunctionType.GetValue() = FunctionType.Exponential Then
            Me.ApplyExponential(loResult, aoMatchedIndexes.AsSegment())
        Else
            Me.ApplyLinear(loResult, aoMatchedIndexes.AsSegment())
        End If

        ' Entries whose index is not in aoMatchedIndexes keep their raw channel values.
        Return loResult
    End Function

    ''' <summary>
    ''' Computes y = M·x + B and clamps it to 0–100. With M = 2 and B = 10: 30 gives 70, 50 gives
    ''' 110 and is clamped to 100, and -20 gives -30 and is clamped to 0. A NaN input fails both
    ''' comparisons and stays NaN.
    ''' </summary>
    Private Sub ApplyLinear(afData As Single(), aoIndexes As ArraySegment(Of Integer))
        Dim lfSlope As Single = Me.LinearM.GetValue()
        Dim lfYOffset As Single = Me.LinearB.GetValue()

        For Each lsIndex As Integer In aoIndexes
            afData(lsIndex) = lfSlope * afData(lsIndex) + lfYOffset

            If afData(lsIndex) < 0 Then
                afData(lsIndex) = 0
            ElseIf afData(lsIndex) > 100 Then
                afData(lsIndex) = 100
            End If
        Next lsIndex
    End Sub

    ''' <summary>
    ''' y = A·e^(B·x), clamped to 0–100 like ApplyLinear. With A = 2 and B = 0.1: 10 gives 5.44,
    ''' and 50 gives 296.8, clamped to 100.
    ''' </summary>
    Private Sub ApplyExponential(afData As Single(), aoIndexes As ArraySegment(Of Integer))
        Dim lfA As Single = Me.ExponentialA.GetValue()
        Dim lfB As Single = Me.ExponentialB.GetValue()

        For Each lsIndex As Integer In aoIndexes
            ' Computed in Double and narrowed with CSng. An exponent large enough to overflow
            ' gives infinity, which the clamp maps to 100 when A is positive; NaN inputs stay NaN
            ' here too.
            afData(lsIndex) = CSng(lfA * Math.Exp(lfB * afData(lsIndex)))

            If afData(lsIndex) < 0 Then
                afData(lsIndex) = 0
            ElseIf afData(lsIndex) > 100 Then
                afData(lsIndex) = 100
            End If
        Next lsIndex
    End Sub

#End Region

#Region "Persistence"
    ''' <summary>
    ''' CopyTo passes False so the target keeps its own key; a missing Key attribute also leaves the
    ''' key unchanged.
    ''' </summary>
    Friend Sub Read(ByVal aoXML As XPathNavigator, ByVal abReadKey As Boolean)
        If abReadKey Then
            Dim loNavigator = aoXML.SelectSingleNode("@Key")
            If loNavigator IsNot Nothing Then Me.Key = loNavigator.Value
        End If

        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)

        ' Events are turned off around Validate so the IsValid setter assigns the field directly
        ' and does not go through Set.
        Me.AllowEvents = False
        Me.Validate()
        Me.AllowEvents = True
    End Sub

    Friend Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("Filter")
        aoWriter.WriteAttributeString("Version", "1")
        aoWriter.WriteAttributeString("Key", Me.Key)
        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
        aoWriter.WriteEndElement()
    End Sub

    Friend Sub CopyTo(ByVal aoTarget As FunctionFilter)
        Dim lsSettings As New XmlWriterSettings()
        lsSettings.Encoding = System.Text.Encoding.Unicode
        ' Keeps the memory stream open when the writer is disposed, so it can be rewound and read
        ' back.
        lsSettings.CloseOutput = False
        Dim loDoc As XPathDocument
        Using lsMemoryStream = New MemoryStream
            Using lsWriter = XmlWriter.Create(lsMemoryStream, lsSettings)
                Me.Write(lsWriter)
            End Using

            ' Rewinds so the reader starts at the beginning of the XML just written.
            lsMemoryStream.Position = 0

            Using lsReader = XmlReader.Create(lsMemoryStream)
                loDoc = New XPathDocument(lsReader)
            End Using
        End Using

        Dim loNavigator As XPathNavigator = loDoc.CreateNavigator
        ' The navigator starts at the document root; moving to its first child places it on the
        ' Filter element whose property items Read loads.
        loNavigator.MoveToFirstChild()
        ' False keeps the target's own key, and Read revalidates the target after loading.
        aoTarget.Read(loNavigator, False)
    End Sub

#End Region

End Class
