''' <summary>
''' A collection of settings values keyed by PropertyBase.ID. Adding a second item with an ID
''' already present throws ArgumentException.
''' </summary>
Public NotInheritable Class PropertyCollection
    Inherits System.Collections.ObjectModel.KeyedCollection(Of Integer, PropertyBase)
    Implements ITypedNotifyPropertyChanged(Of PropertyBase)

#Region "Properties"
    Public Event PropertyChanged As GenericEventHandler(Of PropertyBase, System.ComponentModel.PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of LORDATIX.Properties.PropertyBase).PropertyChanged

    ''' <summary>
    ''' On by default, so a new collection forwards item changes at once.
    ''' </summary>
    Private _AllowNotifications As Boolean = True
    Public Property AllowNotifications() As Boolean
        Get
            Return _AllowNotifications
        End Get
        Set(ByVal value As Boolean)
            _AllowNotifications = value
        End Set
    End Property

#End Region

#Region "Methods"
    Private Sub OnPropertyChanged(ByVal sender As PropertyBase, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' While notifications are off, notices are dropped, not queued, so listeners see none of
        ' the changes made in that time.
        If AllowNotifications Then RaiseEvent PropertyChanged(sender, e)
    End Sub
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PropertyBase)
        ' Every inserted item forwards its change notices through this collection until it is
        ' removed.
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf ItemChangedHandler

    End Sub
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' Detach before the base removal, because once the item is removed this index refers to a
        ' different item or none.
        RemoveHandler MyBase.Item(index).PropertyChanged, AddressOf ItemChangedHandler
        MyBase.RemoveItem(index)

    End Sub
    Private Sub ItemChangedHandler(ByVal sender As PropertyBase, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Adds a property to the collection.
    ''' </summary>
    ''' <param name="aoProperty">The property to be added.</param>
    Public Overloads Sub Add(ByVal aoProperty As PropertyBase)
        MyBase.Add(aoProperty)
    End Sub
    ''' <summary>
    ''' Adds a new property to the collection.
    ''' </summary>
    ''' <param name="aiID">The id of the item to create.</param>
    ''' <param name="aiDataType">The data type of the item to create.</param>
    ''' <remarks>No Member Name.</remarks>
    Public Overloads Sub Add(ByVal aiID As Integer, ByVal aiDataType As eDataType)
        ' Every overload ends in the four-argument Add, and an empty string stands for "no name"
        ' or "no disk path".
        Add(aiID, String.Empty, aiDataType)
    End Sub
    ''' <summary>
    ''' Adds a new property to the collection.
    ''' </summary>
    ''' <param name="aiID">The id of the item to create.</param>
    ''' <param name="aiDataType">The data type of the item to create.</param>
    ''' <param name="asDiskMapPath">The disk path for the storage of 
    ''' the property if it is an indexed property.</param>
    ''' <remarks>No Member Name.</remarks>
    Public Overloads Sub Add(ByVal aiID As Integer, ByVal aiDataType As eDataType, ByVal asDiskMapPath As String)
        Add(aiID, String.Empty, aiDataType, asDiskMapPath)
    End Sub
    ''' <summary>
    ''' Adds a new property to the collection.
    ''' </summary>
    ''' <param name="aiID">The id of the item to add.</param>
    ''' <param name="asName">The name of the member to add.</param>
    ''' <param name="aiDataType">The data type of the item to add.</param>
    Public Overloads Sub Add(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType)
        Add(aiID, asName, aiDataType, String.Empty)
    End Sub
    ''' <summary>
    ''' Adds a new property to the collection.
    ''' </summary>
    ''' <param name="aiID">The id of the item to add.</param>
    ''' <param name="asName">The name of the member to create.</param>
    ''' <param name="aiDataType">The data type of the item to add.</param>
    ''' <param name="asDiskMapPath">The path on disk to store the contents 
    ''' of the property.  An empty value indicates that the property is 
    ''' not to be stored on disk.  This value only applies to the indexed
    ''' types, those which are arrays or which are indexed.</param>
    Public Overloads Sub Add(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType, ByVal asDiskMapPath As String)
        Select Case aiDataType
            Case eDataType.DTBoolean
                Add(New TGBoolean(aiID, asName))
            ' Inherited bytes are stored exactly like plain bytes, and DTInheritedInt32 is handled
            ' the same way below.
            Case eDataType.DTByte, eDataType.DTInheritedByte
                Add(New TGByte(aiID, asName))
            Case eDataType.DTByteArray
                ' Only the array types receive asDiskMapPath. Scalar types ignore it.
                Add(New TGByteArray(aiID, asName, asDiskMapPath))
            Case eDataType.DTDateTime
                Add(New TGDateTime(aiID, asName))
            Case eDataType.DTDouble
                Add(New TGDouble(aiID, asName))
            Case eDataType.DTDoubleArray
                Add(New TGDoubleArray(aiID, asName, asDiskMapPath))
            Case eDataType.DTSingleArray
                Add(New TGSingleArray(aiID, asName, asDiskMapPath))
            Case eDataType.DTInt16
                Add(New TGInt16(aiID, asName))
            Case eDataType.DTInt16Array
                Add(New TGInt16Array(aiID, asName, asDiskMapPath))
            Case eDataType.DTInt32, eDataType.DTInheritedInt32
                Add(New TGInt32(aiID, asName))
            Case eDataType.DTInt32Array
                Add(New TGInt32Array(aiID, asName, asDiskMapPath))
            Case eDataType.DTInt64
                Add(New TGInt64(aiID, asName))
            Case eDataType.DTInt64Array
                Add(New TGInt64Array(aiID, asName, asDiskMapPath))
            Case eDataType.DTString
                Add(New TGString(aiID, asName))
            Case eDataType.DTStringArray
                ' String arrays are created without a disk path, so asDiskMapPath has no effect
                ' for them.
                Add(New TGStringArray(aiID, asName))
            Case eDataType.DTDateTimeArray
                Add(New TGDateTimeArray(aiID, asName, asDiskMapPath))
            Case eDataType.DTSingle
                Add(New TGSingle(aiID, asName))
            Case eDataType.DTColor
                Add(New TGColor(aiID, asName))
            Case Else
                Add(Nothing)
        End Select

    End Sub

    ''' <summary>
    ''' This hides the base Clear, so it disposes the items only when called through a
    ''' PropertyCollection reference.
    ''' </summary>
    Public Overloads Sub Clear()
        Dim loProperty As PropertyBase
        For liIndex As Integer = Count - 1 To 0 Step -1
            loProperty = Items.Item(liIndex)
            loProperty.Dispose()
        Next
        MyBase.Clear()
    End Sub
    ''' <summary>
    ''' The key is read once, when the item is added. If an item's ID changes after that, lookups by
    ''' the new ID will not find it.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As PropertyBase) As Integer
        Return item.ID

    End Function

#Region "Shared Indexers - helps reduce casting"
    ''' <summary>
    ''' coll(id) is the base Item(key), which returns the PropertyBase. A missing id throws
    ''' KeyNotFoundException, and an item of another type throws InvalidCastException here.
    ''' </summary>
    Public Shadows ReadOnly Property ItemAsBoolean(ByVal aiID As Integer) As TGBoolean
        Get
            Return CType(MyBase.Item(aiID), TGBoolean)
        End Get
    End Property
    Public ReadOnly Property ItemAsByte(ByVal aiID As Integer) As TGByte
        Get
            Return CType(MyBase.Item(aiID), TGByte)
        End Get
    End Property
    Public ReadOnly Property ItemAsByteArray(ByVal aiID As Integer) As TGByteArray
        Get
            Return CType(MyBase.Item(aiID), TGByteArray)
        End Get
    End Property
    Public ReadOnly Property ItemAsColor(ByVal aiID As Integer) As TGColor
        Get
            Return CType(MyBase.Item(aiID), TGColor)
        End Get
    End Property
    Public ReadOnly Property ItemAsDateTime(ByVal aiID As Integer) As TGDateTime
        Get
            Return CType(MyBase.Item(aiID), TGDateTime)
        End Get
    End Property
    Public ReadOnly Property ItemAsDateTimeArray(ByVal aiID As Integer) As TGDateTimeArray
        Get
            Return CType(MyBase.Item(aiID), TGDateTimeArray)
        End Get
    End Property
    Public ReadOnly Property ItemAsDouble(ByVal aiID As Integer) As TGDouble
        Get
            Return CType(MyBase.Item(aiID), TGDouble)
        End Get
    End Property
    Public ReadOnly Property ItemAsDoubleArray(ByVal aiID As Integer) As TGDoubleArray
        Get
            Return CType(MyBase.Item(aiID), TGDoubleArray)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt16(ByVal aiID As Integer) As TGInt16
        Get
            Return CType(MyBase.Item(aiID), TGInt16)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt16Array(ByVal aiID As Integer) As TGInt16Array
        Get
            Return CType(MyBase.Item(aiID), TGInt16Array)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt32(ByVal aiID As Integer) As TGInt32
        Get
            Return CType(MyBase.Item(aiID), TGInt32)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt32Array(ByVal aiID As Integer) As TGInt32Array
        Get
            Return CType(MyBase.Item(aiID), TGInt32Array)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt64(ByVal aiID As Integer) As TGInt64
        Get
            Return CType(MyBase.Item(aiID), TGInt64)
        End Get
    End Property
    Public ReadOnly Property ItemAsInt64Array(ByVal aiID As Integer) As TGInt64Array
        Get
            Return CType(MyBase.Item(aiID), TGInt64Array)
        End Get
    End Property
    Public ReadOnly Property ItemAsString(ByVal aiID As Integer) As TGString
        Get
            Return CType(MyBase.Item(aiID), TGString)
        End Get
    End Property
    Public ReadOnly Property ItemAsStringArray(ByVal aiID As Integer) As TGStringArray
        Get
            Return CType(MyBase.Item(aiID), TGStringArray)
        End Get
    End Property
    Public ReadOnly Property ItemAsSingle(ByVal aiID As Integer) As TGSingle
        Get
            Return CType(MyBase.Item(aiID), TGSingle)
        End Get
    End Property
    Public ReadOnly Property ItemAsSingleArray(ByVal aiID As Integer) As TGSingleArray
        Get
            Return CType(MyBase.Item(aiID), TGSingleArray)
        End Get
    End Property
    ''' <summary>
    ''' Generic form of the typed accessors. It throws InvalidCastException when the stored item is
    ''' not a T.
    ''' </summary>
    Public Function ItemAs(Of T As LORDATIX.Properties.PropertyBase)(ByVal aiID As Integer) As T
        Return DirectCast(MyBase.Item(aiID), T)
    End Function
#End Region

    ''' <summary>
    ''' Copies every item into aoTarget by writing this collection to XML in memory and loading it
    ''' back with the normal reader.
    ''' </summary>
    Public Sub CopyItems(ByVal aoTarget As PropertyCollection)
        Dim loWriter As System.Xml.XmlWriter = Nothing
        Dim loSettings As System.Xml.XmlWriterSettings
        Dim loReader As System.Xml.XmlReader
        Dim loDocument As System.Xml.XPath.XPathDocument
        Dim loNav As System.Xml.XPath.XPathNavigator

        ' Keep the target's setting so the Finally block can restore it, even if writing or
        ' loading fails.
        Dim lbOldNotificationState As Boolean = aoTarget.AllowNotifications
        Try
            'Basically, we're going to serialize it out, read it back in, and 
            'use our normal code to restore it to our target collection.  It's FAR easier this way
            'Create our temporary stream.
            Dim loStream As New System.IO.MemoryStream

            'Initialize our writer settings.
            loSettings = New System.Xml.XmlWriterSettings
            loSettings.Encoding = System.Text.Encoding.Unicode

            'Create our xmlwriter to dump everything to the memory stream that we wish to save (which is everything).
            loWriter = System.Xml.XmlWriter.Create(loStream, loSettings)
            loWriter.WriteStartElement("Properties")

            'Go ahead and write everything out.
            Call PropertiesXmlWriter.Write(Me, loWriter)
            loWriter.WriteEndElement()
            ' Flush before rewinding, or buffered output may not have reached the memory stream
            ' yet.
            loWriter.Flush()

            'Now create our Reader for the stopgap memory stream.
            loStream.Position = 0
            ' The reader detects the Unicode encoding from the byte order mark the writer emitted.
            loReader = System.Xml.XmlReader.Create(loStream)
            Try
                loDocument = New System.Xml.XPath.XPathDocument(loReader)
                If loDocument IsNot Nothing Then
                    loNav = loDocument.CreateNavigator()
                    ' Move from the document root onto the "Properties" element, which is the node
                    ' LoadData receives.
                    loNav.MoveToFirstChild()

                    ' Only the target is silenced, and only while it loads. Its previous setting
                    ' comes back in the outer Finally.
                    aoTarget.AllowNotifications = False
                    'Now load the data
                    PropertiesXmlReader.LoadData(aoTarget, loNav)
                End If

            Finally
                If loReader IsNot Nothing Then
                    CType(loReader, IDisposable).Dispose()
                End If
            End Try
        Finally
            ' Runs whether or not the load succeeded, so the target never stays silenced.
            aoTarget.AllowNotifications = lbOldNotificationState
            If loWriter IsNot Nothing Then
                loWriter.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only items implementing INumericProperty are converted. All other items are left unchanged.
    ''' </summary>
    Public Sub SetUnitSystem(ByVal abMetric As Boolean)
        Dim loProperty As LORDATIX.Properties.INumericProperty
        For Each toProperty As PropertyBase In Me
            loProperty = TryCast(toProperty, LORDATIX.Properties.INumericProperty)
            If loProperty IsNot Nothing Then Call loProperty.SetUnitSystem(abMetric)
        Next
    End Sub
#End Region

End Class
