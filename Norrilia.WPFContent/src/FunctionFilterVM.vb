' Edits the LinearM and LinearB values of a FunctionFilter as text. Refresh formats the model
' values into the string properties. The setters parse user text back with Single.TryParse in the
' current culture and write to the model only when the text parses.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages

Public NotInheritable Class FunctionFilterVM
    Inherits FilterItemVM

#Region " Properties "
    ''' <summary>
    ''' True while Refresh fills the text properties, so the formatted values are not parsed back
    ''' into the model.
    ''' </summary>
    Private Property Loading As Boolean

    Private ReadOnly Property FilterModel As FunctionFilter

    Private mLinearM As String
    Public Property LinearM As String
        Get
            Return Me.mLinearM
        End Get
        Set(ByVal value As String)
            Dim lfResult As Single
            ' Text that fails to parse stays in the view model, while the model keeps its last
            ' valid value.
            If Me.SetProperty(Me.mLinearM, value) AndAlso Not Me.Loading AndAlso Single.TryParse(Me.LinearM, lfResult) Then
                Me.FilterModel.LinearM.SetValue(lfResult)
            End If
        End Set
    End Property

    Private mLinearB As String
    Public Property LinearB As String
        Get
            Return Me.mLinearB
        End Get
        Set(ByVal value As String)
            Dim lfResult As Single
            If Me.SetProperty(Me.mLinearB, value) AndAlso Not Me.Loading AndAlso Single.TryParse(Me.LinearB, lfResult) Then
                Me.FilterModel.LinearB.SetValue(lfResult)
            End If
        End Set
    End Property

#End Region '=== Properties ===

    Public Sub New(ByVal aoFilter As Object)
        ' DirectCast throws InvalidCastException if the object is not a FunctionFilter.
        Me._FilterModel = DirectCast(aoFilter, FunctionFilter)

        Dim loTypes As Collection(Of ListItem(Of FunctionType)) = New Collection(Of ListItem(Of FunctionType))
        loTypes.Add(New ListItem(Of FunctionType)(Strings.FunctionLinear, FunctionType.Linear))
        loTypes.Add(New ListItem(Of FunctionType)(Strings.FunctionExponential, FunctionType.Exponential))

        ' Fills the text fields from the model, so they match it from the start.
        Me.Refresh()
    End Sub

#Region " Methods "
    Public Overrides Sub Clear()
    End Sub

    Public Overrides Sub Refresh()
        Me.Loading = True
        ' Rounds to three decimals, so a model value of 1.23456 shows as 1.235. Without the
        ' Loading flag, that rounded text would be parsed and written back.
        Me.LinearM = Me.FilterModel.LinearM.GetValue.ToString("f3", CultureInfo.CurrentCulture)
        Me.LinearB = Me.FilterModel.LinearB.GetValue.ToString("f3", CultureInfo.CurrentCulture)
        Me.Loading = False
    End Sub

#End Region '=== Methods ===

End Class '=== Class FunctionFilterVM
