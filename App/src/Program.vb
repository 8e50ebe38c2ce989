Imports Norrilia.Common
Imports System.Threading
Imports System.IO
Imports LORDATIX
Imports Norrilia
Imports Telerik.Windows.Controls.Map

Namespace Norrilia.WinForms
Public Module Program

    Private Property SplashForm As frmSplashScreen
    Private Property MainForm As frmMain

    <STAThread()> _
    Public Sub Main()

        AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        ' The Or adds the newer protocols to whatever the runtime already allows.
        Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls13
        ProtocolHelper.UseHttpsScheme = True

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        DevExpress.Utils.ToolTipController.DefaultController.Rounded = True
        DevExpress.Utils.ToolTipController.DefaultController.ToolTipLocation = DevExpress.Utils.ToolTipLocation.RightTop
        DevExpress.Utils.ToolTipController.DefaultController.ShowBeak = True
        DevExpress.Utils.AppearanceObject.DefaultFont = System.Drawing.SystemFonts.MessageBoxFont
        DevExpress.XtraEditors.Repository.RepositoryItem.EditValueChangedFiringDelay = 200

        ' Main waits on this event until the splash exists; Set sits in Finally so a failing
        ' constructor does not leave Main blocked.
        Dim oSplashReady As New ManualResetEvent(False)
        Dim oReadingsSplashThread As New Thread(
            Sub()
                Try
                    SplashForm = New frmSplashScreen()
                    ' Reading Handle creates the window handle on the splash thread, which the
                    ' Invoke in CloseSplash needs.
                    Dim hSplash = SplashForm.Handle
                Finally
                    oSplashReady.Set()
                End Try
                Application.Run(SplashForm)
            End Sub)
        oReadingsSplashThread.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the process alive once the main form closes.
        oReadingsSplashThread.IsBackground = True
        oReadingsSplashThread.Start()
        oSplashReady.WaitOne()

        MainForm = New frmMain()
        AddHandler MainForm.Load, AddressOf MainFormLoadHandler
        Application.Run(MainForm)


    End Sub

    Private Sub ThreadExceptionHandler(sender As Object, e As ThreadExceptionEventArgs)
        ' Because this flag is static, only the first exception is logged and triggers the exit;
        ' later ones are ignored.
        Static stb_ExceptionSaved As Boolean

        If Not stb_ExceptionSaved Then
            CloseSplash()
            SaveEvent(e.Exception)
            stb_ExceptionSaved = True
            Application.Exit()
        End If
    End Sub

    Private Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)
        Static stb_ExceptionSaved As Boolean

        If Not stb_ExceptionSaved Then
            CloseSplash()
            ' If the exception object is not an Exception, nothing is logged, but the application
            ' still exits.
            Dim oException = TryCast(e.ExceptionObject, Exception)
            If oException IsNot Nothing Then
                SaveEvent(oException)
            End If
            Application.Exit()
            stb_ExceptionSaved = True
        End If
    End Sub

    Private Sub MainFormLoadHandler(sender As Object, e As EventArgs)

        ' Nothing from the null-conditional counts as False; if the splash had focus, focus is
        ' handed to the main window.
        If SplashForm?.IsForeground() Then
            MainForm.Activate()
        End If
        CloseSplash()

    End Sub

    Private Sub SaveEvent(aoException As Exception)

        Dim sLogFile As String
        Dim oLogger As EventLogger = Nothing


        ' Logs when the options are not loaded yet or when the recording log is enabled.
        If Workspace.Options Is Nothing OrElse Workspace.Options.UseRecordingLog Then
            Try
                sLogFile = IO.Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "The Prisavia Group\Norrilia 8.0\Event Log.xml"
                )

                oLogger = New EventLogger(sLogFile)
                oLogger.AddError(aoException)
            Catch
                ' Ignorem qualsevol error
            Finally
                oLogger?.Dispose()
            End Try
        End If

    End Sub

    Private Sub CloseSplash()

        If SplashForm IsNot Nothing AndAlso
           Not SplashForm.Disposing AndAlso
           Not SplashForm.IsDisposed Then

            Try
                ' Close must run on the splash thread that owns the form; closing it ends that
                ' thread's message loop.
                SplashForm.Invoke(Sub()
                                      SplashForm.Close()
                                  End Sub)
            Catch
                ' ignore
            End Try

        End If

    End Sub

End Module
End Namespace
