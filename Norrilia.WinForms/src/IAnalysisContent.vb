''' <summary>
''' Base analysis panel with an empty overridable ClearData, and Hide and Show redeclared as
''' overridable calls to the control's own versions.
''' </summary>
Friend Class IAnalysisContent
    Inherits UserControl

    Friend Overridable Sub ClearData()
        'Nothing to do here.
    End Sub


    Friend Overridable Shadows Sub Hide()
        MyBase.Hide()
    End Sub

    Friend Overridable Shadows Sub Show()
        MyBase.Show()
    End Sub

End Class
