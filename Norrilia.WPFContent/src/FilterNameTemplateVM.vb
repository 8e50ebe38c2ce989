' Base for filter group name templates. It holds the project, a Ready flag, and LibraryChanges,
' which is a FilterLibraryCollection built from the library passed to the constructor. Subclasses
' edit groups in LibraryChanges and call OnGroupsChanged after each change so that GroupsChanged
' listeners can reload. They implement EditGroup to load an existing group and CommitChanges to
' write their edits to the project.
Imports LORDATIX
Imports Norrilia.Common
Imports Norrilia.Readers

Public MustInherit Class FilterNameTemplateVM
    Inherits ObservableObject

#Region " Events "
    ''' <summary>
    ''' Raised only by OnGroupsChanged, with the template as the sender and Nothing as the
    ''' arguments.
    ''' </summary>
    Friend Event GroupsChanged As GenericEventHandler(Of FilterNameTemplateVM, EventArgs)
#End Region '=== Events ===

#Region " Fields "
    Private _Project As Project
    ''' <summary>
    ''' False until a subclass finishes setup. FilterNameTemplateNoneVM uses it to ignore group
    ''' creation and renaming before then.
    ''' </summary>
    Private _Ready As Boolean

    ''' <summary>
    ''' Assigned once in the constructor. Subclasses add libraries to it but cannot replace it.
    ''' </summary>
    Private ReadOnly _LibraryChanges As FilterLibraryCollection
#End Region '=== Fields ===

#Region " Properties "
    Protected Property Project As Project
        Get
            Return Me._Project
        End Get
        Set(ByVal value As Project)
            Me._Project = value
        End Set
    End Property
    Protected Property Ready As Boolean
        Get
            Return Me._Ready
        End Get
        Set(ByVal value As Boolean)
            Me._Ready = value
        End Set
    End Property

    Friend ReadOnly Property LibraryChanges As FilterLibraryCollection
        Get
            Return Me._LibraryChanges
        End Get
    End Property

    Private mFirstNewGroupKey As String
    Public Property FirstNewGroupKey As String
        Get
            Return Me.mFirstNewGroupKey
        End Get
        Protected Set(ByVal value As String)
            Me.mFirstNewGroupKey = value
        End Set
    End Property

    Private mName As String
    Public Property Name As String
        Get
            Return Me.mName
        End Get
        Protected Set(ByVal value As String)
            Me.mName = value
        End Set
    End Property

    Private mID As String
    ''' <summary>
    ''' FilterNameTemplateNoneVM sets this to its generator key, which is also the key of the stored
    ''' generator it edits.
    ''' </summary>
    Public Property ID As String
        Get
            Return Me.mID
        End Get
        Protected Set(ByVal value As String)
            Me.mID = value
        End Set
    End Property
#End Region '=== Properties ===

#Region " Constructors "
    Protected Sub New(ByVal aoProjectFilterLibrary As FilterLibrary)
        Me._LibraryChanges = New FilterLibraryCollection(aoProjectFilterLibrary)
    End Sub
#End Region

#Region " Methods "
    '--- Command Implementations
    Protected Sub OnGroupsChanged()
        ' Listeners receive Nothing for the EventArgs, so handlers must not read the argument.
        RaiseEvent GroupsChanged(Me, Nothing)
    End Sub

    '--- Property Page Base Overrides
    Friend MustOverride Sub CommitChanges()

    Friend MustOverride Sub EditGroup(ByVal asGroupKey As String)
#End Region '=== Methods ===

End Class '=== class FilterNameTemplateVM
