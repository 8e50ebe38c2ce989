/*
 * Starts the desktop application. It sets OpenTelemetry resource attributes, reads
 * appsettings.json and decodes its Base64 key values, then builds Azure Monitor logger and tracer
 * providers only when the loaded options allow analytics; otherwise it uses a null logger factory.
 * Inside a Startup activity it hooks exit and exception handlers, shows a splash form on a second
 * STA thread, sets editor defaults, prepares the map clients and the shared WPF Application, and
 * builds the main form. The main form's Load closes the splash. Both exception handlers log, close
 * the splash and close the main form, and exit disposes telemetry and the map HttpClient.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using Azure.Monitor.OpenTelemetry.Exporter;

using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;

using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

using OpenTelemetry;
using OpenTelemetry.Logs;
using OpenTelemetry.Trace;

using PrisaviaGroup.Maps.Azure.Render;

using Norrilia.Common;
using Norrilia.Readers;
using Norrilia.WinForms;
using Norrilia.WPFContent;
using Norrilia.WPFContent.Map;

using Telerik.Windows.Controls.Map;

namespace Norrilia
{
    /// <summary>
    /// Initial configuration and main program entry point
    /// </summary>
    internal sealed class Program
    {

        #region Private fields

        /// <summary>
        /// Built once by CreateConfiguration before anything reads it; the two KeyValue entries are
        /// overwritten with their decoded text, so every later reader gets decoded values.
        /// </summary>
        static IConfiguration _configuration;
        /// <summary>
        /// Stays null when analytics are off; ShutdownTelemetry relies on the null-conditional
        /// dispose for that case.
        /// </summary>
        static TracerProvider _tracerProvider;
        /// <summary>
        /// Written on the splash thread and read from the main thread, which is why CloseSplash
        /// waits on _splashShown and closes the form through Invoke.
        /// </summary>
        static frmSplashScreen _splashForm;
        /// <summary>
        /// One client shared by the attribution service for the whole run and disposed on
        /// application exit.
        /// </summary>
        static HttpClient _azureMapClient;
        // Set once the splash is shown on its own thread; until then CloseSplash would find no
        // form (or no handle) to close.
        static readonly ManualResetEvent _splashShown = new ManualResetEvent(false);

        #endregion


        #region Entry Point

        /// <summary>
        /// WinForms and the WPF Application created below both need a single-threaded apartment on
        /// this UI thread.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // OpenTelemetry requires these environment variables to be set
            var instanceId = Guid.NewGuid().ToString();
            var instanceName = "Norrilia";
            var version = Utils.ProductVersion();

            // Set before any provider is built so the attributes are picked up; the new GUID per
            // launch makes each run report as its own instance.
            Environment.SetEnvironmentVariable("OTEL_RESOURCE_ATTRIBUTES", $"service.name={instanceName},service.instance.id={instanceId},service.version={version}");

            // Create configuration
            CreateConfiguration();

            // A missing or unparsable setting falls back to true: "False" parses to false, while
            // "no" fails to parse and gives true.
            if (bool.TryParse(_configuration["CanCleanExceptions"], out bool cleanExceptionValue))
                Instrumentation.CanCleanExceptions = cleanExceptionValue;
            else
                Instrumentation.CanCleanExceptions = true;

            // Options must be created first for logging factories
            Options options = null;
            // Options may still be null afterwards; the null-conditional check below then treats
            // analytics as not allowed.
            Options.LoadOptions(ref options);

            // Configure log and tracing providers (telemetry providers) if allowed; otherwise there is nothing to provide
            ILoggerFactory factory;
            if (options?.AllowAnalytics == true) {
                // The log processor copies the exception-cleaning flag set above, so that flag
                // must be settled first.
                factory = LoggerFactory.Create(builder => ConfigureLoggingBuilder(builder, new LogProcessor()
                {
                    CanCleanExceptions = Instrumentation.CanCleanExceptions
                }));
                // The user id handed to the activity processor is a hex hash, or empty when no
                // names could be read.
                _tracerProvider = BuildTracerProvider(new ActivityProcessor(CreateUserId()), instanceName);
            }
            else {
                factory = NullLoggerFactory.Instance;
            }

            // Configure initial log and startup traces/spans
            ReaderUtils.LoggerFactory = factory;
            // The ActivitySource name matches the source the tracer provider subscribes to via
            // AddSource, so startup spans reach the exporter; with a different name they would not
            // be exported.
            TelemetryHelpers.Instrumentation = new Instrumentation(factory, new ActivitySource(instanceName, version));

            frmMain form;
            // The span covers setup through form construction; Application.Run is outside the
            // using block, so the span ends before the message loop starts.
            using (TelemetryHelpers.Instrumentation.ActivitySource.StartActivity("Startup", ActivityKind.Server)) {

                // Application setting
                Application.ApplicationExit += Application_ApplicationExit;
                Application.ThreadException += ThreadExceptionHandler;
                // Covers exceptions on threads other than the UI message loop, which
                // ThreadException handles.
                AppDomain.CurrentDomain.UnhandledException += UnhandledExceptionHandler;
                Application.EnableVisualStyles();
                // Must run before any window is created, which is why it comes before the splash
                // thread starts.
                Application.SetCompatibleTextRenderingDefault(false);

                // Asynchronously open Splash Window
                Thread splashThread = new Thread(() => {
                    _splashForm = new frmSplashScreen();
                    _splashForm.Shown += (s, e) => _splashShown.Set();
                    // Runs a separate message loop on this thread, so the splash keeps painting
                    // while the main thread builds the main form.
                    Application.Run(_splashForm);
                });
                // The apartment must be set before Start; forms require STA.
                splashThread.SetApartmentState(ApartmentState.STA);
                splashThread.Start();
                // The main form is built once the splash is up, not while both threads draw their
                // first text (libgdiplus under Mono does not bear that).
                _splashShown.WaitOne(TimeSpan.FromSeconds(10));

                // Configure Default Tooltip Setting
                ToolTipController.DefaultController.Rounded = true;
                ToolTipController.DefaultController.ToolTipLocation = ToolTipLocation.RightTop;
                ToolTipController.DefaultController.ShowBeak = true;

                // Default Appearance Setting 
                AppearanceObject.DefaultFont = SystemFonts.MessageBoxFont;
                // XtraEditors -> Editors default property change
                RepositoryItem.EditValueChangedFiringDelay = 200;

                // GIS configuration
                _azureMapClient = new HttpClient() {
                    BaseAddress = new Uri("https://atlas.microsoft.com/")
                };

                // Use HTTPS for map requests
                ProtocolHelper.UseHttpsScheme = true;

                var providerBuilder = new ProviderBuilder();
                // The same decoded map key goes to both the provider builder and the attribution
                // service.
                providerBuilder.AzureMapsKey = _configuration["MapOptions:KeyValue"];

                var attributionService = new AzureAttributionService(_azureMapClient);
                attributionService.Key = _configuration["MapOptions:KeyValue"];

                // The hosted WPF views need the one WPF Application (its dispatcher and the shared styles).
                // Without WPF (Mono) the WinForms shell starts all the same.
                try {
                    // Kept in a NoInlining method, so a missing WPF assembly surfaces as an
                    // exception inside that call and is caught here rather than when Main is
                    // compiled.
                    CreateWpfApplication();
                }
                catch (Exception ex) {
                    // The failure is only recorded; startup continues without the WPF Application.
                    Instrumentation.AddException<Program>(ex);
                }

                // Create form logger
                var logger = factory.CreateLogger<frmMain>();
                // The factory receives the provider builder and attribution service configured
                // above; the Load handler added next closes the splash.
                form = new frmMain(new MapParentViewModelFactory(providerBuilder, attributionService), logger);
                form.Load += MainFormLoadHandler;
            }

            // Main window display
            Application.Run(form);
        }

        #endregion


        #region Event Handlers

        private static void Application_ApplicationExit(object sender, EventArgs e)
        {
            // Disposing the providers flushes pending telemetry before the process ends; the map
            // client is released after that.
            ShutdownTelemetry();
            _azureMapClient?.Dispose();
        }

        private static void ThreadExceptionHandler(object sender, ThreadExceptionEventArgs e)
        {
            // Logs first, then closes the splash and marks the main form as closing because of an
            // exception.
            LogUnhandledException(e.Exception);
            CloseSplash();
            CloseApplication();
        }

        private static void UnhandledExceptionHandler(object sender, UnhandledExceptionEventArgs e)
        {
            // ExceptionObject need not be an Exception; the as cast then passes null to the
            // logger.
            LogUnhandledException(e.ExceptionObject as Exception);
            CloseSplash();
            CloseApplication();
        }

        private static void MainFormLoadHandler(object sender, EventArgs e)
        {
            // When the splash reports it is in the foreground, the main form is activated so it is
            // not left behind once the splash closes.
            if (_splashForm != null && _splashForm.IsForeground()) {
                (Application.OpenForms["frmMain"] as frmMain)?.Activate();
            }

            CloseSplash();
        }

        #endregion


        #region Private Methods

        private static TracerProvider BuildTracerProvider(BaseProcessor<Activity> processor, string serviceName)
        {
            Action<AzureMonitorExporterOptions> optionsHandler = (o) => {
                // Reads the already-decoded connection string when the exporter options are
                // applied.
                o.ConnectionString = _configuration["TelemetryOptions:KeyValue"];
            };

            // SetErrorStatusOnException marks activities that record an exception as errors; only
            // activities from the source named serviceName are collected and exported.
            var azureExporter = OpenTelemetry.Sdk.CreateTracerProviderBuilder()
                .SetErrorStatusOnException(true)
                .AddSource(serviceName)
                .AddAzureMonitorTraceExporter(optionsHandler)
                .AddProcessor(processor)
                .Build();

            return azureExporter;
        }

        private static void ConfigureLoggingBuilder(ILoggingBuilder builder, BaseProcessor<LogRecord> processor)
        {
            Action<OpenTelemetryLoggerOptions> loggerHandler = (logging) => {
                logging.IncludeFormattedMessage = true;
                // Logs go to the same Azure Monitor connection string as traces, and each record
                // also passes through the given processor.
                logging.AddAzureMonitorLogExporter((o) => {
                    o.ConnectionString = _configuration["TelemetryOptions:KeyValue"];
                });
                logging.AddProcessor(processor);
            };

            builder.AddOpenTelemetry(loggerHandler);
        }

        private static void CloseApplication()
        {
            // The main form is found by name among the open forms; if it is not open, nothing is
            // closed.
            if (Application.OpenForms["frmMain"] is frmMain mainForm) {
                mainForm.IsCloseReasonException = true;
                mainForm.Close();
            }
        }

        private static void CloseSplash()
        {
            // The main form may load before the splash thread has shown it: wait for that first
            // (bounded, in case the splash failed).
            _splashShown.WaitOne(TimeSpan.FromSeconds(10));
            // Invoke runs Close on the splash thread that owns the form; any exception, such as a
            // handle already gone, is discarded so the exit path continues.
            if (_splashForm != null && !_splashForm.Disposing && !_splashForm.IsDisposed) {
                try {
                    _splashForm.Invoke(new Action(() => {
                        _splashForm.Close();
                    }));
                }
                catch {
                }
            }
        }

        private static void CreateConfiguration()
        {
            var builder = new ConfigurationBuilder()
                .AddJsonFile("appsettings.json");

            _configuration = builder.Build();
            // A missing key passes null to Convert.FromBase64String, which throws, so startup
            // stops here.
            _configuration["MapOptions:KeyValue"] = FromBase64(_configuration["MapOptions:KeyValue"]);
            _configuration["TelemetryOptions:KeyValue"] = FromBase64(_configuration["TelemetryOptions:KeyValue"]);
        }

        /// <summary>
        /// Creates the WPF Application on this (the UI) thread if none exists: closing a WPF dialog
        /// must not shut its dispatcher down, and views that do not merge Styles.xaml themselves
        /// find its keys in the application's resources.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void CreateWpfApplication()
        {
            // Only one WPF Application may exist per AppDomain, so an existing one is kept as it
            // is.
            if (System.Windows.Application.Current != null) return;
            // Constructing the instance makes it Application.Current, so no reference needs to be
            // stored.
            var application = new System.Windows.Application { ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown };
            application.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary {
                Source = new Uri("/Norrilia.WPFContent;component/Resources/Styles.xaml", UriKind.Relative)
            });
        }

        private static string CreateUserId()
        {
            // The domain plus user name is tried first, then the machine plus user name, and a
            // failure at either step is ignored. The result is empty when both fail; otherwise it
            // is the hex form of the string's hash code, so a hash of 255 gives "ff".
            string userName = "";

            try {
                userName = Environment.UserDomainName + Environment.UserName;
            }
            catch {
            }

            if (string.IsNullOrEmpty(userName)) {
                try {
                    userName = Environment.MachineName + Environment.UserName;
                }
                catch {
                }
            }

            if (!string.IsNullOrEmpty(userName)) {
                userName = userName.GetHashCode().ToString("x", CultureInfo.InvariantCulture);
            }

            return userName;
        }

        private static string FromBase64(string text)
        {
            // Text that is not valid Base64 throws FormatException; the decoded bytes are read as
            // UTF-8.
            var bytes = Convert.FromBase64String(text);
            return Encoding.UTF8.GetString(bytes);
        }

        private static void LogUnhandledException(Exception ex)
        {
            // LoggerFactory may be null here; the message text is empty, so the exception carries
            // all the detail.
            Instrumentation.LoggerFactory?.CreateLogger<Program>()?.LogError(ex, String.Empty);
            // Marks whichever activity is current on this thread as failed, with no description.
            Activity.Current?.SetStatus(ActivityStatusCode.Error, null);
        }

        private static void ShutdownTelemetry()
        {
            // The trace provider is disposed before the instrumentation; both are null-safe for
            // runs without analytics.
            _tracerProvider?.Dispose();
            TelemetryHelpers.Instrumentation?.Dispose();
        }

        #endregion

    }
}
