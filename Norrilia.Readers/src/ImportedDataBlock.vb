Imports System
Imports TaggedDataStorage
Imports Norrilia.Languages
''' <summary>
''' Info is set once in the constructor and cannot change afterwards.
''' </summary>
Public MustInherit Class ImportedDataBlock
#Region " Public Properties "
    ' Gets information about the data block
    Public ReadOnly Property Info() As TdsReadInfo
#End Region

#Region " Protected Methods "
    ' Initializes a new instance
    Protected Sub New(ByVal aoInfo As TdsReadInfo)
        Me._Info = aoInfo
    End Sub
#End Region

End Class
