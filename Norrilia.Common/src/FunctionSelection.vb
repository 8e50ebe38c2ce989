' Records which function was chosen for one data source and whether that choice is usable. The
' single FunctionKey value lives in a property collection. Any change there is re-raised as this
' object's PropertyChanged and triggers Validate, which sets IsValid when the key is non-empty.
' Write emits a FunctionSelection element whose Key attribute holds the data source as a number.
' Read restores that key when asked, loads the property data, then validates with events switched
' off.
Option Explicit On
Option Strict On


Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Xml

''' <summary>The function selection holds an automatically selected function along with the data source from 
''' which this function was selected. Function selection is a contributing-condition for filters, defining which 
''' data fields are enabled constraints. </summary>
Public NotInheritable Class FunctionSelection
    Inherits LORDATIX.ObservableObject
    Implements LORDATIX.Collections.IKey(Of Readers.eDataSource)
    Implements IFilterValid

    Private Enum eProperty
        None = 0
        FunctionKey
    End Enum

    ''' <exclude/>
    Private ReadOnly Property Properties As LORDATIX.Properties.PropertyCollection

    ''' <summary>The key of the function in master data.</summary>
    Public ReadOnly Property FunctionKey As LORDATIX.Properties.TGString
        Get
            Return Properties.ItemAsString(eProperty.FunctionKey)
        End Get
    End Property

    Public Property Key As Readers.eDataSource Implements LORDATIX.Collections.IKey(Of Readers.eDataSource).Key
        Get
            Return mKey
        End Get
        Private Set(value As Readers.eDataSource)
            mKey = value
        End Set
    End Property
    Private mKey As Readers.eDataSource

    Public Property IsValid As Boolean Implements IFilterValid.IsValid
        Get
            Return mIsValid
        End Get
        Private Set(value As Boolean)
            ' Only a real change is stored. With events allowed it goes through MyBase.Set,
            ' otherwise the field is written without any notification.
            If (mIsValid <> value) Then
                If (MyBase.AllowEvents) Then
                    MyBase.Set(Of Boolean)(mIsValid, value, "IsValid")
                    Return
                End If
                mIsValid = value
            End If
        End Set
    End Property
    Private mIsValid As Boolean

    ''' <exclude/>
    Friend Sub New(aKey As Norrilia.Readers.eDataSource)
        Me.Key = aKey

        Me._Properties = New LORDATIX.Properties.PropertyCollection()

        Me.Properties.Add(eProperty.FunctionKey, "FunctionKey", LORDATIX.Properties.eDataType.TGString)

        AddHandler Properties.PropertyChanged, AddressOf PropertyChangedHandler
    End Sub

    Private Sub PropertyChangedHandler(sender As LORDATIX.Properties.PropertyBase, e As PropertyChangedEventArgs)
        MyBase.RaisePropertyChanged(e.PropertyName)

        ' A change reported as IsValid does not start another validation, so validating never
        ' re-enters itself through this handler.
        If (e.PropertyName <> NameOf(IsValid)) Then
            Me.Validate()
        End If
    End Sub

    ''' <exclude/>
    Friend Sub Read(aoXML As XPathNavigator, abReadKey As Boolean)
        Dim loKey As XPathNavigator

        If (abReadKey) Then
            loKey = aoXML.SelectSingleNode("@Key")
            If (loKey IsNot Nothing) Then
                ' The attribute holds the enum's integer value, as written by Write with the "d"
                ' format, so the two round-trip.
                Me.Key = CType(loKey.ValueAsInt, Norrilia.Readers.eDataSource)
            End If
        End If

        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoXML)

        ' With events off, the final validation of loaded data updates IsValid silently; events
        ' are switched back on afterward.
        MyBase.AllowEvents = False
        Me.Validate()
        MyBase.AllowEvents = True
    End Sub

    ''' <exclude/>
    Friend Sub Write(aoWriter As XmlWriter)

        aoWriter.WriteStartElement("FunctionSelection")
        aoWriter.WriteAttributeString("Version", "1")
        aoWriter.WriteAttributeString("Key", Me.Key.ToString("d"))

        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)

        aoWriter.WriteEndElement()

    End Sub

    ''' <exclude/>
    Private Sub Validate()
        ' An empty FunctionKey (length 0) makes the selection invalid, and any text makes it
        ' valid.
        Me.IsValid = (Me.FunctionKey.Length > 0)
    End Sub

End Class
