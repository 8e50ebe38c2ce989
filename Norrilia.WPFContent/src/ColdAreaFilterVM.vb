' Wraps a ColdEdgeFilter for binding and exposes the filter's method setting as a single on/off
' flag. The constructor reads the filter's current method into FilterEnabled. Later changes to the
' flag are written back to the same filter object.
Imports LORDATIX
Imports Norrilia.Common

Public NotInheritable Class ColdAreaFilterVM
    Inherits FilterItemVM

#Region " Properties "
    Private _Filter As ColdEdgeFilter
    Private Property Filter As ColdEdgeFilter
        Get
            Return Me._Filter
        End Get
        Set(ByVal value As ColdEdgeFilter)
            Me._Filter = value
        End Set
    End Property

    Private mFilterEnabled As Boolean
    Public Property FilterEnabled As Boolean
        Get
            Return Me.mFilterEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The filter method is written, as 1 or 0, only when Set reports a change, so
            ' assigning the current value leaves the filter untouched.
            If Me.Set(Me.mFilterEnabled, value, "FilterEnabled") Then
                If value Then
                    Me.Filter.Method.SetValue(1)
                Else
                    Me.Filter.Method.SetValue(0)
                End If
            End If
        End Set
    End Property
#End Region '=== Properties ===

#Region " Constructors "
    Friend Sub New(ByVal aoFilter As ColdEdgeFilter)
        Me.Filter = aoFilter

        ' Any other method value leaves FilterEnabled at its default of False. Assigning True here
        ' also writes 1 back through the setter, while False is no change and writes nothing.
        If Me.Filter.Method.GetValue = eColdEdgeFilterMethod.ExcludeAboveThreshold Then
            Me.FilterEnabled = True
        ElseIf Me.Filter.Method.GetValue = eColdEdgeFilterMethod.None Then
            Me.FilterEnabled = False
        End If
    End Sub
#End Region '=== Constructors ===

#Region " Methods "
    Public Overrides Sub Clear()
    End Sub
    Public Overrides Sub Refresh()
    End Sub

#End Region '=== Methods ===

End Class '=== class ColdAreaFilterVM
