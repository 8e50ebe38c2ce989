Option Explicit On
Option Strict On

Imports System.ComponentModel

''' <summary>Identifies the property changed and, optionally, the key of the location filter concerned.</summary>
Public Class OperationFilterPropertyChangedEventArgs
    Inherits PropertyChangedEventArgs

    ''' <summary>Constructor.</summary>
    ''' <param name="propertyName">Name of the property being changed.</param>
    Public Sub New(ByVal propertyName As String)
        MyBase.New(propertyName)
    End Sub

    ''' <summary>
    ''' Use this overload when the change concerns one location filter. With the other overload,
    ''' LocationFilterKey stays Nothing.
    ''' </summary>
    Public Sub New(ByVal propertyName As String, asLocationFilterKey As String)
        MyBase.New(propertyName)
        Me._LocationFilterKey = asLocationFilterKey
    End Sub

    Public ReadOnly Property LocationFilterKey As String

End Class
