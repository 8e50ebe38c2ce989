#Region "Imports"

Imports System.Globalization
Imports System.Runtime.InteropServices

Imports LORDATIX

Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Common.C

#End Region

#Region "Enums"
#End Region

#Region "Class"

Public NotInheritable Class FilterGroupFolderCollection
    Inherits LORDATIX.Collections.ObservableKeyedCollection(Of String, FilterGroupFolder)
    Implements IEquatable(Of FilterGroupFolderCollection)
#Region "Fields"

#End Region

#Region "Constants"

    ''' <summary>
    ''' Used for holding miscellaneous FilterGroups.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const csNoneFolderID As String = ""

    ''' <summary>
    ''' Used for holding filter groups created at control lines.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const csLaneFolderID As String = "541595462CCC47D89DE39A9E2B5EDAB5"

    ''' <summary>
    ''' Used for holding filter groups created by Lifts.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const csLiftFolderID As String = "1649ECBF6950445BB3F1F50C257E270C"

    ''' <summary>
    ''' Used for holding filter groups created by Lots.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const csLotFolderID As String = "3363BC5ED724437287C205E58D10A277"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the filter group collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The four built-in folders are added on every construction. NoneFolder, LaneFolder,
        ' LiftFolder and LotFolder look them up by these constant keys.
        Call Add(New FilterGroupFolder(csNoneFolderID, Strings.FilterGroupFolderMisc))
        Call Add(New FilterGroupFolder(csLaneFolderID, Strings.FilterGroupFolderOffset))
        Call Add(New FilterGroupFolder(csLiftFolderID, Strings.FilterGroupFolderLift))
        Call Add(New FilterGroupFolder(csLotFolderID, Strings.FilterGroupFolderLot))

    End Sub

#End Region

#Region "Properties"

#End Region

#Region "Indexers"

    ''' <summary>
    ''' Gets the misc filterGroupFolder.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property NoneFolder As FilterGroupFolder
        Get
            Return Me.Item(csNoneFolderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the filterGroupFolder containing filter groups created by lanes.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property LaneFolder As FilterGroupFolder
        Get
            Return Me.Item(csLaneFolderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the filterGroupFolder containing filter groups created by Lifts.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property LiftFolder As FilterGroupFolder
        Get
            Return Me.Item(csLiftFolderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the filterGroupFolder containing filter groups created by Lots.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property LotFolder As FilterGroupFolder
        Get
            Return Me.Item(csLotFolderID)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Folder with the specified name, or null if one does not exist.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Friend ReadOnly Property ItemByName(ByVal asName As String) As FilterGroupFolder
        Get
            ' A linear scan that returns the first folder whose name matches, ignoring case.
            ' It returns Nothing when no folder matches.
            For Each loFolder As FilterGroupFolder In Me
                If String.Equals(loFolder.Name.GetValue, asName, StringComparison.OrdinalIgnoreCase) Then
                    Return loFolder
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds a new FilterGroupFolder with the default name (Folder #) to the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AddNew() As FilterGroupFolder
        Dim lsName As String
        Dim lsBaseName As String = Strings.NewFolder

        ' Me(...) calls the ItemByName default property, so an existing name that differs only
        ' in case still counts as taken.
        Dim loFolder As FilterGroupFolder = Me(lsBaseName)

        If loFolder Is Nothing Then
            lsName = lsBaseName
        Else
            Dim lnIndex As Integer = 1
            ' Counts up from 1 until a free name turns up. With the base name and "<base> 1"
            ' taken, the new folder gets "<base> 2". The loop always ends, since the
            ' collection is finite.
            Do
                lsName = lsBaseName & " " & lnIndex.ToString(CultureInfo.CurrentCulture)
                loFolder = Me(lsName)

                If loFolder Is Nothing Then
                    Exit Do
                Else
                    lnIndex += 1
                End If
            Loop
        End If

        'we have a new name, create the folder.
        loFolder = New FilterGroupFolder(lsName, False)
        Call Add(loFolder)

        Return loFolder

    End Function

    ''' <summary>
    ''' Determines whether this folder matches that of the other.
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As FilterGroupFolderCollection) As Boolean Implements IEquatable(Of FilterGroupFolderCollection).Equals
        ' Differing counts end the check early, before any key lookups.
        If other Is Nothing Then
            Return False
        ElseIf Me.Count <> other.Count Then
            Return False
        End If

        Dim loFolder As FilterGroupFolder = Nothing
        Dim loOtherFolder As FilterGroupFolder = Nothing

        'make sure all of the folders in this collection have counterparts in the other.
        For Each loFolder In Me
            ' Each folder here needs a folder under the same key in the other collection, and
            ' the two names must match. A folder with no counterpart makes the collections
            ' unequal.
            If other.TryGetValue(loFolder.Key, loOtherFolder) Then
                If loFolder.Name.GetValue <> loOtherFolder.Name.GetValue Then
                    Return False
                End If
            Else
                Return False
            End If
        Next

        ' The same check runs the other way, so a key found only in the other collection also
        ' gives False.
        For Each loOtherFolder In other
            If MyBase.TryGetValue(loOtherFolder.Key, loFolder) Then
                If loFolder.Name.GetValue <> loOtherFolder.Name.GetValue Then
                    Return False
                End If
            Else
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Determines whether this folder matches that of the other.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim loValue As FilterGroupFolderCollection = TryCast(obj, FilterGroupFolderCollection)

        If loValue Is Nothing Then
            Return False
        Else
            Return Equals(loValue)
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        ' A constant keeps any two equal collections on the same hash code, whatever folders
        ' they hold. As a result every instance falls into one bucket of a hashed container.
        Return 1
    End Function

#End Region

#Region "Event Handlers"
#End Region

End Class

#End Region

#Region "Class"

Public NotInheritable Class FilterGroupGeneratorCollection
    Inherits LORDATIX.Collections.ObservableKeyedCollection(Of String, FilterNameTemplate)
#Region "Fields"
#End Region

#Region "Constants"
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
        ' Set before the built-in templates are added. Nothing in this constructor sets it
        ' back to True.
        Me.AllowNotifications = False
        Me.Add(New CustomLibraryGenerator)
        Me.Add(New FilterNameTemplateAASHTO)

    End Sub

#End Region

#Region "Properties"
#End Region

#Region "Indexers"
#End Region

#Region "Methods"
#End Region

#Region "Event Handlers"
#End Region

End Class

#End Region

#Region "Class"

''' <summary>
''' Contains and tracks the inputs to the filter.
''' </summary>
''' <remarks></remarks>
Public Class FilterInputs

#Region "Fields"

    Private _ImportedFiles As ImportedFileCollection
    Private _FileLUT As LORDATIX.DynamicTable

    Private _StateCache As Dictionary(Of String, Object)

#End Region

#Region "Constants"
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    ''' <param name="aoFiles"></param>
    ''' <param name="aoFileLUT"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aoFiles As ImportedFileCollection, ByVal aoFileLUT As LORDATIX.DynamicTable)
        ' The references are stored as given, with no copy and no null check.
        _ImportedFiles = aoFiles
        _FileLUT = aoFileLUT
        ' Each instance starts with its own empty cache. ShallowCopy relies on this when it
        ' refills the cache for the copy.
        _StateCache = New Dictionary(Of String, Object)

    End Sub

#End Region

#Region "Indexers"
#End Region

#Region "Properties"

    Friend ReadOnly Property ImportedFiles As ImportedFileCollection
        Get
            Return _ImportedFiles
        End Get
    End Property

    Friend ReadOnly Property FileLUT As LORDATIX.DynamicTable
        Get
            Return _FileLUT
        End Get
    End Property

    Friend ReadOnly Property StateCache As Dictionary(Of String, Object)
        Get
            Return _StateCache
        End Get

    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only the cache dictionary is new. ImportedFiles and FileLUT are the same objects as in
    ''' this instance. Entries are copied one by one, so keys added to or removed from the
    ''' copy's cache leave this cache alone. Cached values of reference type are still shared
    ''' objects.
    ''' </summary>
    Friend Function ShallowCopy() As FilterInputs
        Dim loNewFilterInputs As FilterInputs = New FilterInputs(ImportedFiles, FileLUT)

        For Each loStateCacheItem As KeyValuePair(Of String, Object) In StateCache
            loNewFilterInputs.StateCache.Add(loStateCacheItem.Key, loStateCacheItem.Value)
        Next

        Return loNewFilterInputs

    End Function

#End Region

#Region "Event Handlers"
#End Region

End Class

#End Region
