''' -----------------------------------------------------------------------------
''' <summary>
'''   Base type for a value property.
''' </summary>
''' <remarks>
'''   Provides the necessary components for a value property.
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ValueProperty(Of T)
    Inherits PropertyBase

#Region "Methods"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Sets the value of the property.
    ''' </summary>
    ''' <param name="aoValue">The value to set.</param>
    ''' <remarks></remarks>
    Public MustOverride Sub SetValue(ByVal aoValue As T)

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines if the value of this property matches a value in another property.
    ''' </summary>
    ''' <param name="aoComparison">Contains the value to test for matching.</param>
    ''' <returns>Returns a flag determining if the property and the value are a match.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public MustOverride Function ValueMatches(ByVal aoComparison As ValueProperty(Of T)) As Boolean

#End Region

#Region "Properties & Methods"
    ''' <summary>
    ''' Contains the value to this property.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property InternalValue As T

    ''' <summary>
    ''' Gets the value of this property.
    ''' </summary>
    ''' <returns>Returns the value of this property.</returns>
    ''' <remarks></remarks>
    Public Function GetValue() As T
        ' Returns the stored value unconverted, which is the default of T until a derived
        ' SetValue stores one.
        Return InternalValue
    End Function

#End Region

    Protected Sub New(ByVal aiID As Integer, _
                      ByVal asName As String, _
                      ByVal aiDataType As eDataType, _
                      ByVal aiElementByteSize As Integer)
        MyBase.New(aiID, asName, aiDataType, aiElementByteSize)
    End Sub

End Class
