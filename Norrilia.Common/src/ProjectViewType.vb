' Stores an eProjectViewType in an integer-backed property, declares the nine view kinds as a
' nested enum, and maps each kind to a localized label.
Imports LORDATIX.Properties

Public NotInheritable Class ProjectViewType
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    ''' <summary>
    ''' The stored integer is cast straight to these members, so the explicit numbers must stay as
    ''' they are for values already stored to keep their meaning.
    ''' </summary>
    Public Enum eProjectViewType
        Home = 0
        Viewer = 1
        Editor = 2
        SpotTests = 3
        Analysis = 4
        Layers = 5
        Alignment = 6
        Sublots = 7
        Filters = 8
    End Enum

    Public Shadows Function GetValue() As eProjectViewType
        Return CType(MyBase.InternalValue, eProjectViewType)
    End Function

    Public Overloads Function ToString() As String
        Return ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As eProjectViewType) As String
        Select Case Value
            Case eProjectViewType.Analysis
                Return Languages.Strings.ViewAnalysis
            Case eProjectViewType.Editor
                Return Languages.Strings.ViewEditor
            Case eProjectViewType.Layers
                Return Languages.Strings.ViewLayers
            Case eProjectViewType.Viewer
                ' Viewer is labelled with the maps string.
                Return Languages.Strings.ViewMaps
            Case eProjectViewType.SpotTests
                Return Languages.Strings.SpotTests
            Case eProjectViewType.Filters
                Return Languages.Strings.Filters
            Case eProjectViewType.Alignment
                Return Languages.Strings.Alignment
            Case eProjectViewType.Sublots
                Return Languages.Strings.Sublots
            ' Home has no case, so like unknown values it returns an empty string.
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
