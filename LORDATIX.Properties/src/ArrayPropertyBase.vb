Imports System.IO
Imports System.ComponentModel
Imports LORDATIX.Common
Imports LORDATIX.Common.Utility
Imports LORDATIX.Properties.Common

''' -----------------------------------------------------------------------------
''' <summary>
'''   Abstract base class for arrays.
''' </summary>
''' <remarks>
'''   All arrays require a set of basic fields independent of type.  This class 
'''   encapsulates those properties.
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ArrayPropertyBase
    Inherits PropertyBase

#Region "Constants"

    ''' <summary>
    ''' Defines the maximum size of a buffer when work with streams.
    ''' </summary>
    ''' <remarks>
    ''' The size is (32 -> 1024 -> 32KB).
    ''' </remarks>
    Private Const ciBufferSize As Integer = 32 * 1024

#End Region

#Region "Member Variables"
    ''' <summary>
    '''   The stream of the mapped file.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private mMappedFile As FileStream

    ' Store the data file.
    Private Property MappingFolder As String = String.Empty
    ''' <summary>
    ''' Set by CreateMapping or LoadMapping. RemoveMapping leaves it set, so a later
    ''' CreateMapping reopens the same path.
    ''' </summary>
    Private Property MappedFilename As String = String.Empty

#End Region

#Region "Properties"
    
    ''' <summary>
    ''' Defines a stream for the mapped file that contains this array.
    ''' </summary>
    ''' <value><c>FileStream</c> can write only as a single peer.</value>
    ''' <returns>Returns a <c>FileStream</c> that can write only as a single peer, or Nothing if the array is not mapped.</returns>
    ''' <remarks>
    ''' The stream is opened when the mapping is created.
    ''' </remarks>
    Protected Friend Property MappedFile As FileStream
        Get
            Return mMappedFile
        End Get
        Private Set(ByVal value As FileStream)
            mMappedFile = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the <c>BinaryReader</c> used for reading the mapped
    ''' array.
    ''' </summary>
    ''' <value>An initialized <c>BinaryReader</c> object.</value>
    ''' <returns>Initialized <c>BinaryReader</c>.</returns>
    ''' <remarks>
    ''' <para>
    ''' <c>ArrayPropertyBase</c> does not provide a
    ''' write <c>BinaryWriter</c> property like the MappedReader.
    ''' It is the "Writer" that calls the protected methods
    ''' that produce Ready = False and Ready = True events,
    ''' which find expression only within a PropertyLibrary
    ''' that will collect Names in an ArrayChangedList, hence
    ''' the presumption is that if you are modifying an
    ''' ArrayProperty by use of its internal BinaryWriter, you
    ''' will not be needing the ReadyEvents.
    '''
    ''' </para>
    ''' </remarks>
    Protected Property MappedReader As BinaryReader

    ''' <summary>
    ''' The reader and writer wrap MappedFile itself, so all three share one position and every
    ''' access must seek first.
    ''' </summary>
    Protected Property MappedWriter As BinaryWriter

    ''' <summary>
    ''' Gets flag determining if the array is mapped to a file.
    ''' </summary>
    ''' <value>
    ''' True if the array is mapped to a file.
    ''' False if the array is in memory.
    ''' </value>
    ''' <returns>
    ''' Returns the flag.
    ''' </returns>
    ''' <remarks>
    ''' <para>
    ''' The array is mapped when it is created with a non empty mapping folder.
    ''' </para>
    ''' </remarks>
    Friend Property IsMapped As Boolean
        Get
            Return mIsMapped
        End Get
        Private Set(ByVal value As Boolean)
            mIsMapped = value
        End Set
    End Property
    Private mIsMapped As Boolean

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   The length of the array.
    ''' </summary>
    ''' <remarks>If the array is set to be mapped to disk the length
    ''' is the actual length even when the array is in memory.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Length() As Integer
        Protected Set(ByVal Value As Integer)
            ' Setting Length does not touch storage. Resize, RemoveMapping and LoadMapping
            ' keep it in step with the array or file.
            miLength = Value
        End Set
        Get
            Return miLength
        End Get
    End Property
    Private miLength As Integer

    ''' <summary>
    ''' Gets the upper bound subscript of the array.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property UpperBound As Integer
        Get
            ' Returns -1 when the property is empty.
            Return Length - 1
        End Get
    End Property

    ''' <summary>
    ''' Gets the current filename used by the array to store the data.
    ''' </summary>
    ''' <value><para>Filename has no path information.</para></value>
    ''' <returns>The filename.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataFilename() As String
        Get
            ' Return the file name without the path information.
            Return Path.GetFileName(MappedFilename)
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Types Management"

    ''' <summary>
    ''' No mapping is made with this constructor, so IsMapped stays False.
    ''' </summary>
    Protected Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType, _
                      ByVal aiElementByteSize As Integer)
        MyBase.New(aiID, asName, aiDataType, aiElementByteSize)
    End Sub

    Protected Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal aiDataType As eDataType, _
                      ByVal aiElementByteSize As Integer, ByVal asMappedFile As String)
        MyBase.New(aiID, asName, aiDataType, aiElementByteSize)

        ' Attempt to create a mapped file.
        MappingFolder = asMappedFile

        ' Only a non-empty folder maps the array. CreateDirectory does nothing if the folder
        ' already exists.
        If asMappedFile.IsNotEmpty Then
            ' Ensure a directory is present to store the file.
            Directory.CreateDirectory(MappingFolder)

            If asMappedFile.IsNotEmpty Then
                ' Attempt to create a mapped file.
                CreateMapping()
            End If
        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Dispose the array property.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Skipped after ArrayProperty.Dispose, because RemoveMapping has already cleared
        ' IsMapped.
        If disposing And IsMapped Then

            ' Ensure the array is unmapped.
            ' The mapped file could be removed after the array is disposed.
            RemoveMapping()

        End If

        ' Allow polymorphic behavior.
        MyBase.Dispose(disposing)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Create a mapping file.
    ''' </summary>
    ''' <remarks>
    '''   Ensures the file and formats are available for use.</remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateMapping()

        ' This array is mapped.
        IsMapped = True

        ' Check for an existing file.
        If String.IsNullOrEmpty(MappedFilename) Then

            ' Create a new filename.
            MappedFilename = Utility.GetTempFileName(MappingFolder)

        End If

        ' Open the file stream.
        MappedFile = New FileStream( _
            MappedFilename, _
            FileMode.OpenOrCreate, _
            FileAccess.ReadWrite, _
            FileShare.Read, _
            ciBufferSize, _
            FileOptions.SequentialScan _
        )

        ' Create a binary stream to write and read the file with.
        MappedReader = New BinaryReader(MappedFile)
        ' OpenOrCreate keeps existing file contents, which LoadMapping relies on.
        ' FileShare.Read lets other readers, such as OpenReadStream, open the file while this
        ' stream holds write access.
        MappedWriter = New BinaryWriter(MappedFile)

    End Sub

    ''' <summary>
    ''' Length is cleared before the streams are closed. A failed delete is ignored and leaves
    ''' the file on disk; for example, a stream from OpenReadStream that is still open would
    ''' prevent the delete.
    ''' </summary>
    Protected Sub RemoveMapping()

        ' Empty out the array.
        ' Some calls recursively through set length back as they 
        ' empty out the underlying storage and the length is
        ' greater than zero.
        Length = 0

        ' Release any resources.
        If MappedFile IsNot Nothing Then MappedFile.Dispose()
        MappedFile = Nothing

        If MappedReader IsNot Nothing Then MappedReader.Dispose()
        MappedReader = Nothing

        If MappedWriter IsNot Nothing Then MappedWriter.Dispose()
        MappedWriter = Nothing

        ' Ensure the file is removed.
        Try : File.Delete(MappedFilename) : Catch : End Try

        ' Define that the array is no longer mapped
        IsMapped = False

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Load the mapping file and update the header information.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Function LoadMapping(ByVal aMappedFilename As String) As Boolean

        ' Build the path of the file.
        Dim aMappedFilepath As String = Path.Combine(MappingFolder, aMappedFilename)

        ' Remove current mapping.
        RemoveMapping()

        ' Set the mapping file.
        MappedFilename = aMappedFilepath

        ' Reload the mapping file.
        CreateMapping()

        ' Update the length from the size of the file.
        Length = Convert.ToInt32(Utility.GetFileSize(aMappedFilepath) / Me.ElementByteSize)

        ' Length is the file size divided by ElementByteSize, rounded by Convert.ToInt32 to
        ' the nearest even value; for example, 100 bytes of 8 byte elements gives 12.5, which
        ' becomes 12.
        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a stream that is positioned at the beginning of the property data.
    ''' </summary>
    ''' <returns>A stream, or null reference (<c>Nothing</c> in Basic) if the property is empty.</returns>
    ''' <remarks>
    ''' The stream is read only and shares read access.
    ''' </remarks>
    Public Function OpenReadStream() As Stream

        ' Writes still buffered in MappedFile must reach the file before another stream reads it.
        MappedFile?.Flush()
        ' Ensure the file exists, otherwise, the property is an empty array.
        If File.Exists(MappedFilename) Then Return New FileStream(MappedFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        ' Default to no stream.
        Return Nothing

    End Function

#End Region

#End Region

#Region "Methods to be implemented"

    ''' <summary>
    ''' Derived classes raise one change event per actual length change.
    ''' </summary>
    Public MustOverride Function Resize(ByVal aiLength As Integer, ByVal abPreserve As Boolean) As Boolean

    ''' <summary>
    ''' Sort the values of the array.
    ''' </summary>
    ''' <param name="aiSortedIndexes"></param>
    ''' <remarks></remarks>
    Public MustOverride Sub Sort(ByVal aiSortedIndexes() As Integer)

#End Region

End Class
