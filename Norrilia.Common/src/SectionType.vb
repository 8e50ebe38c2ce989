Imports LORDATIX.Properties

Public NotInheritable Class SectionType
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' This builds a standalone value with ID 0 and no name that holds only the section type.
    ''' </summary>
    Public Sub New(aiType As eSectionType)
        Me.New(0, String.Empty)
        MyBase.InternalValue = CType(aiType, Integer)
    End Sub

    Public Enum eSectionType
        'NEW ENUM MEMBERS MUST BE *APPENDED* TO THE LIST!!!
        Undefined = 0
        Location = 1
        Time = 2
        'NEW ENUM MEMBERS MUST BE *APPENDED* TO THE LIST!!!
    End Enum

    ''' <summary>
    ''' GetValue casts the stored integer directly, which is why new members are only appended.
    ''' </summary>
    Public Shadows Function GetValue() As eSectionType
        Return CType(MyBase.InternalValue, eSectionType)
    End Function

End Class
