''' <summary>
''' The empty project control.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class EmptyProject
    Inherits IContentControl

    ''' <summary>
    ''' Initializes a new instance of EmptyProject.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetLanguage()

        ' Keeps the designer font family and changes only the size, to 14.25 points.
        lblAddContent.Font = New Font(lblAddContent.Font.FontFamily, 14.25!)

    End Sub

    ''' <summary>
    ''' Hide the control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Hide()

        MyBase.RibbonPageGroup.Visible = False
        MyBase.Visible = False

    End Sub

    ''' <summary>
    ''' Display the control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)

        ' The notice has no ribbon commands, so its page group stays hidden even when the control
        ' is shown.
        MyBase.RibbonPageGroup.Visible = False
        MyBase.Visible = True

    End Sub

    ''' <summary>
    ''' Sets strings on the empty project control to match the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub SetLanguage()

        ' Also called from the constructor, so the label holds the translated notice from the
        ' start.
        lblAddContent.Text = Norrilia.Languages.Strings.EmptyProjectNotice

    End Sub

    ''' <summary>
    ''' Clear all data from the empty project control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ClearData()

    End Sub

End Class
