' Keeps a tree node's IsValid flag and warning visibility in step with the filter it wraps and
' with all of its child nodes. The constructors hook the child collection, and the filter when it
' raises PropertyChanged. Each handler funnels into SetWarning, and SetWarning is the only code
' that writes IsValid. Because a parent listens for its children's "IsValid" changes, a warning
' raised on one node is recomputed at each ancestor up the tree.
Imports System.Windows

Public NotInheritable Class FilterNode
    Inherits TreeNodeVMBase

    ''' <summary>
    ''' Builds a node with no parent and a freshly generated key. This is the only constructor that
    ''' sets EnforceSort, which is read when a child's name edit finishes.
    ''' </summary>
    Public Sub New(ByVal abEnforceSort As Boolean)
        MyBase.Key = Norrilia.Readers.ReaderUtils.CreateKey
        _EnforceSort = abEnforceSort
        AddHandler Children.CollectionChanged, AddressOf ChildrenCollectionChangedHandler
    End Sub

    Public Sub New(ByVal aoParent As TreeNodeVMBase)
        MyBase.New(aoParent)
        AddHandler Children.CollectionChanged, AddressOf ChildrenCollectionChangedHandler
    End Sub

    ''' <summary>
    ''' The key comes from the filter when the filter implements IKey(Of String); otherwise the key
    ''' set by the base constructor is kept.
    ''' </summary>
    Public Sub New(ByVal aoParent As TreeNodeVMBase, ByVal aoFilter As Object)
        Me.New(aoParent)
        _Filter = aoFilter
        Dim loKey As LORDATIX.Collections.IKey(Of String) = TryCast(aoFilter, LORDATIX.Collections.IKey(Of String))
        If loKey IsNot Nothing Then
            MyBase.Key = loKey.Key
        End If
        Dim loNPC As ComponentModel.INotifyPropertyChanged = TryCast(aoFilter, ComponentModel.INotifyPropertyChanged)
        If loNPC IsNot Nothing Then
            AddHandler loNPC.PropertyChanged, AddressOf FilterChangedHandler
        End If
        ' If the filter does not raise PropertyChanged, IsValid is checked once here and again
        ' only when the child collection changes.
        Me.SetWarning()
    End Sub

    Private Sub FilterChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsValid" Then
            Me.SetWarning()
        End If
    End Sub

    ''' <summary>
    ''' Every item added to or removed from Children must be a FilterNode, because the For Each
    ''' loops cast to it. Replace both subscribes the new item and unsubscribes the old one. Other
    ''' actions, such as Reset, change no subscriptions but still recompute the warning.
    ''' </summary>
    Private Sub ChildrenCollectionChangedHandler(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add OrElse e.Action = Collections.Specialized.NotifyCollectionChangedAction.Replace Then
            For Each loItem As FilterNode In e.NewItems
                AddHandler loItem.PropertyChanged, AddressOf ChildPropertyChangedHandler
            Next
        End If
        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove OrElse e.Action = Collections.Specialized.NotifyCollectionChangedAction.Replace Then
            For Each loItem As FilterNode In e.OldItems
                RemoveHandler loItem.PropertyChanged, AddressOf ChildPropertyChangedHandler
            Next
        End If

        Me.SetWarning()
    End Sub

    Private Sub ChildPropertyChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsValid" Then
            Me.SetWarning()
        End If
    End Sub

    ''' <summary>
    ''' IsValid is True only when the filter is valid, or does not implement IFilterValid, and every
    ''' child is valid. All returns True for an empty child list, so a leaf depends on its filter
    ''' alone. For example, a valid filter with one invalid child gives IsValid False and a visible
    ''' warning.
    ''' </summary>
    Private Sub SetWarning()
        Dim loFilterValid As Common.IFilterValid = TryCast(Me.Filter, Common.IFilterValid)

        If loFilterValid Is Nothing Then
            If Children.All(Function(item) DirectCast(item, FilterNode).IsValid) Then
                Me.IsValid = True
                Me.WarningVisibility = Visibility.Collapsed
            Else
                Me.IsValid = False
                Me.WarningVisibility = Visibility.Visible
            End If
        ElseIf loFilterValid.IsValid Then
            If Children.All(Function(item) DirectCast(item, FilterNode).IsValid) Then
                Me.IsValid = True
                Me.WarningVisibility = Visibility.Collapsed
            Else
                Me.IsValid = False
                Me.WarningVisibility = Visibility.Visible
            End If
        Else
            Me.IsValid = False
            Me.WarningVisibility = Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Shadows the base lookup only to return the typed node. A found node that is not a FilterNode
    ''' makes DirectCast throw.
    ''' </summary>
    Friend Shadows Function Find(asKey As String) As FilterNode
        Return DirectCast(MyBase.Find(asKey), FilterNode)
    End Function

#Region "Public Properities"
    Public Enum eItemType
        Undefined
        Root
        BaseFilter
        DataFilter
        OperationFilter
        ColdAreaFilter
        ListFilter
        NumericFilter
        TimeFilter
        LocationFilter
        OverrideFilter
        FunctionFilter
        FunctionFilterSelection
    End Enum

    Private _Filter As Object
    Public ReadOnly Property Filter As Object
        Get
            Return _Filter
        End Get
    End Property

    Public Property ItemType As eItemType
    Public Property MachineProject As Common.MachineProject
    Public ReadOnly Property EnforceSort As Boolean

    ''' <summary>
    ''' Starts True, so a node whose state has not been computed yet shows no warning.
    ''' </summary>
    Private mIsValid As Boolean = True
    Public Property IsValid As Boolean
        Get
            Return mIsValid
        End Get
        Private Set(value As Boolean)
            ' The "IsValid" name passed here must match the string that FilterChangedHandler and
            ' ChildPropertyChangedHandler compare against, or parents stop updating.
            [Set](mIsValid, value, "IsValid")
        End Set
    End Property

    Private mWarningVisibility As Visibility = Visibility.Collapsed
    Public Property WarningVisibility As Visibility
        Get
            Return mWarningVisibility
        End Get
        Set(value As Visibility)
            [Set](mWarningVisibility, value, "WarningVisibility")
        End Set
    End Property

#End Region
End Class
