''' <summary>
''' Base class for content controls.
''' </summary>
''' <remarks></remarks>
Friend Class IContentControl
#Region " Properties "

    ''' <summary>
    ''' Ready is tracked as a stack seeded with one True. Example: setting False, False, True leaves
    ''' Ready False; one more True makes it True again.
    ''' </summary>
    Private ReadOnly moReady As Stack(Of Boolean) = New Stack(Of Boolean)(New Boolean() {True})

#Region " Ready "

    ''' <summary>
    ''' Whether the content control is ready.
    ''' </summary>
    Protected Property Ready As Boolean
        Get
            Return moReady.Peek()
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' Each True must match an earlier False. Otherwise the seed is popped, and the
                ' next Peek or Pop throws on the empty stack.
                moReady.Pop()
            Else
                moReady.Push(False)
            End If
        End Set
    End Property

#End Region

#Region " RibbonPageGroup "

    ''' <summary>
    ''' Each control owns its own page group; derived Show and Hide set its visibility.
    ''' </summary>
    Protected ReadOnly Property RibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup = New DevExpress.XtraBars.Ribbon.RibbonPageGroup

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Performs initialization on the content control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Initialize(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)

    End Sub

    ''' <summary>
    ''' Set language on the content control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SetLanguage()

    End Sub

    ''' <summary>
    ''' Hide the content control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Hide()

    End Sub

    ''' <summary>
    ''' Show the content control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)

    End Sub

    ''' <summary>
    ''' Displays/update data on the content control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub UpdateData(ByVal aoProject As Common.Project)

    End Sub

    ''' <summary>
    ''' Clears the machine session data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub ClearData()

    End Sub

    ''' <summary>
    ''' Displays a data view in the content control.
    ''' </summary>
    ''' <param name="aoViewModel"></param>
    Public Overridable Sub UpdateViewModel(ByVal aoViewModel As Norrilia.Reports.ContentVM)

    End Sub

#End Region

End Class
