Option Explicit On

''' View model for the add files results window.
Public NotInheritable Class AddFilesResultsVM

#Region "Constructors"

    ''' Constructor - Sets the results text.
    Public Sub New(ByVal asResults As String)
        ' Stored exactly as given, including Nothing. The view binds Results one way, so the
        ' text stays fixed while the window is open.
        _Results = asResults

    End Sub

#End Region

#Region "Properties"

    Private _Results As String
    ''' Gets the Norrilia add files results.
    Public ReadOnly Property Results() As String
        Get
            Return _Results
        End Get
    End Property

#End Region

End Class  'AddFilesResultsVM
