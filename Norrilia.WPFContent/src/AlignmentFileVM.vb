' Wraps an alignment file for display: the constructor copies its key into Value and its name into
' Text, then builds one AlignmentVM per contained alignment in source order. Later changes to the
' source file are not reflected in Alignments.
Imports System.Collections.ObjectModel
Imports LORDATIX.Properties
Imports Norrilia.Common

Public NotInheritable Class AlignmentFileVM
    Inherits LORDATIX.ObservableObject

#Region "Constructors"

    Public Sub New(aoAlignmentFile As Common.AlignmentFile)
        _Value = aoAlignmentFile.Key
        Me.Text = aoAlignmentFile.Name.GetValue
        _Alignments = New ObservableCollection(Of AlignmentVM)
        For Each loAlignment In aoAlignmentFile.Alignments
            Dim loAVM = New AlignmentVM(loAlignment)
            Alignments.Add(loAVM)
        Next
    End Sub

#End Region

#Region "Properties"

    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            ' Goes through Set so that bindings on "Text" are told when the value changes.
            Me.Set(mText, value, "Text")
        End Set
    End Property
    Private mText As String

    Public ReadOnly Property Value As String

    Public ReadOnly Property Alignments As ObservableCollection(Of AlignmentVM)

#End Region

End Class
