Imports LORDATIX.Common

''' -----------------------------------------------------------------------------
''' <summary>
'''   Contains a basic set of property components.
''' </summary>
''' <remarks>
'''   No direct way to notify a property changed. Use a derivative that implements
'''   a mechanism to set the value of the property.
''' </remarks>
Public MustInherit Class PropertyBase
    Implements ITypedNotifyPropertyChanged(Of PropertyBase)
    Implements IDisposable

#Region "Events"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Allow objects to register to be notified when the property has changed.
    ''' </summary>
    ''' <param name="PropertyBase"></param>
    ''' <param name="PropertyChangedEventArgs"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Event PropertyChanged As GenericEventHandler(Of PropertyBase, System.ComponentModel.PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of PropertyBase).PropertyChanged
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the ID of the property.
    ''' </summary>
    ''' <remarks>
    ''' Read-only once set during the construction of the object.
    ''' </remarks>
    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property
    Private _ID As Integer

    ''' <summary>
    ''' Returns the name of the property.
    ''' </summary>
    ''' <returns>The name of the property.</returns>
    ''' <remarks>
    ''' Read only object.
    ''' </remarks>
    Public Property Name() As String
        Private Set(ByVal Value As String)
            mName = Value
        End Set
        Get
            Return mName
        End Get
    End Property
    Private mName As String = ""

    ''' <summary>
    ''' Gets the type of value that this property contains.
    ''' </summary>
    ''' <value>This property is readonly.</value>
    ''' <returns>Returns the type of value this property contains.</returns>
    ''' <remarks></remarks>
    Public Property DataType As eDataType
        Private Set(aoValue As eDataType)
            mDataType = aoValue
        End Set
        Get
            Return mDataType
        End Get
    End Property
    Private mDataType As eDataType

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets flag determining if change events are raised.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Each False suppresses one level; each True releases one level.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Ready() As Boolean
        Get
            ' When no events are pending, this property is always true, so
            ' if nobody sets it for the first time, the next change of state 
            ' is the last one, but this is not a sentinel event even though
            ' it leaves the property in the ready state after the change.
            If moReady.Count = 0 Then Return True
            ' Only False is ever pushed, so Ready is True exactly when no suppression is
            ' outstanding.
            Return moReady.Peek()
        End Get
        Set(ByVal value As Boolean)
            ' Setting ready true after being pushed false hides one level
            If value Then
                ' Release one level of suppression.
                If moReady.Count <> 0 Then
                    ' A True with an empty stack is ignored, so extra releases cannot go below
                    ' zero. Nesting example: False, False, True leaves one level, and Ready
                    ' stays False.
                    moReady.Pop()
                End If
            Else
                ' This will hide one level with a false value
                moReady.Push(value)

            End If
        End Set
    End Property
    Private ReadOnly moReady As New Stack(Of Boolean)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or set the size of an element in the array.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    '''   Defines how much space is necessary in a memory mapped file.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Property ElementByteSize() As Integer
        Private Set(ByVal Value As Integer)
            mElementByteSize = Value
        End Set
        Get
            Return mElementByteSize
        End Get
    End Property
    Private mElementByteSize As Integer

#End Region

#Region "Operations"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Raises a PropertyChanged event.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Sub OnPropertyChanged()
        ' Only raise the event if the Ready member is true.
        If Ready Then
            ' Suppressed changes are not queued or replayed, so callers raise one event
            ' themselves after releasing.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes the property.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Sub New(ByVal aiID As Integer, _
                      ByVal asName As String, _
                      ByVal aiDataType As eDataType, _
                      ByVal aiElementByteSize As Integer)
        MyBase.New()
        _ID = aiID
        Name = asName
        DataType = aiDataType
        ' ID, Name, DataType and ElementByteSize are set only here. An ElementByteSize of 0 or
        ' less makes the array stream copies throw NotSupportedException.
        ElementByteSize = aiElementByteSize
    End Sub

#End Region

#Region "IDisposable Support"

    ' To detect redundant calls
    Private disposedValue As Boolean
    ''' <summary>
    ''' Only this base part checks disposedValue; derived overrides run their cleanup on every
    ''' call before reaching here.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose managed resources.

            End If
            ' Free unmanaged resources.

        End If
        Me.disposedValue = True
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Dispose the object.
    ''' </summary>
    ''' <remarks>
    ''' Does not rely on derived constructors having completed, so a call to Dispose
    ''' before the object is fully constructed does not fail.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not moev items to this oepration.
        ' Ensure each derivced object does not reference disposed properties 
        ' or resources before invokation of the base.Dispose method.
        Dispose(True)

        ' Surpress the finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
