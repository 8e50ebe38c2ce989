'*******************************************************************************
'   File:		IAnalysisContent.vb
'   Purpose:	base class for common functionality for all content controls 
'***********************************************************************************

Namespace Norrilia.WinForms
Friend Class IAnalysisContent
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Friend Overridable Sub ClearData()
        'no data to clear
    End Sub
    ''' <summary>
    ''' Shadows hides Control.Hide, so only calls made through an IAnalysisContent reference reach
    ''' overrides.
    ''' </summary>
    Friend Overridable Shadows Sub Hide()
        MyBase.Hide()
    End Sub
    Friend Overridable Shadows Sub Show()
        MyBase.Show()
    End Sub
End Class
End Namespace
