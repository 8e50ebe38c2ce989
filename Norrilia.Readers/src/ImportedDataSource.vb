Imports TaggedDataStorage
Imports LORDATIX.Collections

''' <summary>
''' One data source of a tagged-data (TDS) file: the blocks read from its section, by name.
''' Names are matched ignoring case.
''' </summary>
Public NotInheritable Class ImportedDataSource

    Private ReadOnly _Blocks As New List(Of ImportedDataBlock)

    ''' <summary>All blocks of this source in file order.</summary>
    Public ReadOnly Property Blocks As IEnumerable(Of ImportedDataBlock)
        Get
            Return _Blocks
        End Get
    End Property

    ''' <summary>The scalar block with this name, or Nothing.</summary>
    Default Public ReadOnly Property Item(asName As String) As ImportedDataBlockScalar
        Get
            Return _Blocks.OfType(Of ImportedDataBlockScalar).FirstOrDefault(Function(b) String.Equals(b.Info.BlockName, asName, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ''' <summary>The array block with this name, or Nothing.</summary>
    Public Function ArrayBlock(asName As String) As ImportedDataBlockArray
        Return _Blocks.OfType(Of ImportedDataBlockArray).FirstOrDefault(Function(b) String.Equals(b.Info.BlockName, asName, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Add(aoBlock As ImportedDataBlock)
        _Blocks.Add(aoBlock)
    End Sub

End Class

''' <summary>
''' A block holding one value. The value is kept in the member that fits its data type (numbers
''' also as ValueDouble); ValueSingle carries the block's unit.
''' </summary>
Public NotInheritable Class ImportedDataBlockScalar
    Inherits ImportedDataBlock

    Public Sub New(aoInfo As TdsReadInfo)
        MyBase.New(aoInfo)
    End Sub

    Public Property ValueByte As Byte
    Public Property ValueString As String = String.Empty
    Public Property ValueDouble As Double
    Public Property ValueInt64 As Long
    Public Property ValueDateTime As DateTime
    Public ReadOnly Property ValueSingle As New LORDATIX.Properties.ReadOnlySingle

End Class

''' <summary>
''' A block holding a series: either given whole in its section, or declared there and filled
''' row by row from the log data. Only the list of its data type is used.
''' </summary>
Public NotInheritable Class ImportedDataBlockArray
    Inherits ImportedDataBlock

    Public Sub New(aoInfo As TdsReadInfo)
        MyBase.New(aoInfo)
    End Sub

    Public ReadOnly Property ValuesByte As New FixedList(Of Byte)(16)
    Public ReadOnly Property ValuesDouble As New FixedList(Of Double)(16)
    Public ReadOnly Property ValuesInt32 As New FixedList(Of Integer)(16)
    Public ReadOnly Property ValuesInt64 As New FixedList(Of Long)(16)
    Public ReadOnly Property ValuesSingle As New FixedList(Of Single)(16)

End Class

''' <summary>One value of a log-data row, typed by the column it belongs to.</summary>
Public NotInheritable Class ImportedDataValue
    Public Property DataTypeID As TdsDataTypeID
    Public Property ValueByte As Byte
    Public Property ValueDouble As Double
    Public Property ValueInt32 As Integer
    Public Property ValueInt64 As Long
    Public Property ValueSingle As Single
    Public Property ValueDateTime As DateTime
End Class
