' Runs the uninstall wizard's application lifecycle. Startup records the common data path,
' initializes file logging and cancels itself if a data error was recorded, logging fails or a
' service process is still running. Otherwise the wizard form runs as the main form. When it
' closes and _uninstallRequested is set, the shutdown handler stops the Windows service and hands
' removal to Windows Installer, falling back to the Control Panel programs list. Thread and
' unhandled exceptions are shown to the user and logged when a log writer exists.
Imports System.IO
Imports System.ServiceProcess
Imports Pelvera.Office.Application.Logging

Namespace My

Partial Friend Class MyApplication
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    ''' <summary>
    ''' Multiple copies may run at once, and because shutdown follows the main form closing, the
    ''' Shutdown handler runs after the wizard form is dismissed.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        Me.IsSingleInstance = false
        Me.EnableVisualStyles = true
        Me.SaveMySettingsOnExit = True
        Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub OnCreateMainForm()
        ' The wizard form's default instance becomes the main form, so its closing ends the
        ' application.
        Me.MainForm = Global.TaskCleaner.Wizards.CleanupUninstallWizard
    End Sub
End Class

Partial Friend Class MyApplication
    Private _statusText As String = ""
    Private _errorLogWriter As IErrorLogWriter
    ''' <summary>
    ''' Read only by the Shutdown handler; while it stays False, closing the wizard simply exits
    ''' without stopping the service or running the installer.
    ''' </summary>
    Friend _uninstallRequested As Boolean = False
    Private _commonAppDataPath As String
    ''' <summary>
    ''' A non-empty value at startup cancels the application before the wizard form is shown.
    ''' </summary>
    Public dataRetrievalError As String = ""

    ''' <summary>
    ''' Provides handling for the Shutdown event of the application.
    ''' </summary>
    Private Sub OnDockitSPMgrServiceCleanerShutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        ' Uninstall runs only after the wizard has set the request flag.
        If (Me._uninstallRequested) Then
            ' The service is stopped before Windows Installer starts; StopService returns only
            ' after it reports Stopped, cannot be stopped or fails.
            StopService()

            Try

                Me._errorLogWriter = Nothing

                Try
                    ' Process.Start returns once the installer is launched, without waiting, so
                    ' the wizard exits while Windows Installer removes the product; /qr runs it
                    ' with a reduced user interface.
                    Process.Start("MsiExec.exe", "/uninstall {B5F108BC-7055-429E-911F-E0326F21F2A5} /qr")

                Catch e1 As Exception
                    ' Sends a launch failure on to the outer handler, which shows the
                    ' manual-uninstall warning.
                    Throw
                End Try
            Catch ex As Exception
                MessageBox.Show("Dockit SharePoint Manager Service Uninstall Wizard is unable to invoke Windows Installer program to remove Dockit SharePoint Manager Service application" & ControlChars.CrLf & ControlChars.CrLf & _
                   ex.Message & "Please uninstall Dockit SharePoint Manager Service application manually using 'Add/Remove programs' applet available in the Control Panel", "Dockit SharePoint Manager Service Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                Try
                    ' Opens Programs and Features for the manual route; a failure here is ignored
                    ' because nothing else remains to try.
                    Process.Start("control.exe", "appwiz.cpl")
                Catch e2 As Exception
                End Try
            Finally

            End Try
        End If


    End Sub

    ''' <summary>
    ''' Stops the local service and blocks with no timeout until it reports Stopped. A service that
    ''' cannot stop is left alone, and any error, such as an unknown service name making CanStop
    ''' throw, is shown in a message box rather than rethrown, so the uninstall still goes ahead.
    ''' </summary>
    Friend Sub StopService()
        Try
            Dim svcController As ServiceController
            Dim ServiceName As String = "DockitSPMgrService"

            svcController = New ServiceController(ServiceName, System.Environment.MachineName)

            If Not (svcController Is Nothing) Then

                ' if the service can be stopped, then try to stop it

                If svcController.CanStop Then
                    svcController.Stop()

                    ' wait until the server service has stopped

                    svcController.WaitForStatus(ServiceControllerStatus.Stopped)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Stop Service :")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the local service and blocks until it reports Running; unlike StopService it catches
    ''' nothing, so failures reach the caller.
    ''' </summary>
    Friend Sub StartService()
        Dim svcController As ServiceController
        Dim ServiceName As String = "DockitSPMgrService"

        svcController = New ServiceController(ServiceName, System.Environment.MachineName)
        svcController.Start()
        svcController.WaitForStatus(ServiceControllerStatus.Running)
    End Sub

    ''' <summary>
    ''' Setting e.Cancel ends the application before the main form appears. Logging is initialized
    ''' before the process check because that check writes its failures through the active error log
    ''' writer.
    ''' </summary>
    Private Sub OnInitializeMainForm(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        Environment.CurrentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

        ' Exceptions on the UI thread are routed to OnThreadException instead of ending the
        ' process.
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnThreadException
        Control.CheckForIllegalCrossThreadCalls = False
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.OnDockitSPMgrServiceCleanerGetVersionInfo()

        Me._commonAppDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso\Dockit SharePoint Manager Service")

        ' Each check below stops startup at the first failure, so later checks do not run.
        If Not String.IsNullOrEmpty(Me.dataRetrievalError) Then
            e.Cancel = True
            Return
        End If

        If Not Me.InitializeLogging() Then
            e.Cancel = True
            Return
        End If

        ' A True result, meaning a matching process exists or the check itself failed, blocks the
        ' wizard.
        If Me.EnsureApplicationInstanceRunning() Then

            MessageBox.Show("Dockit SharePoint Manager Service Uninstall Wizard is unable to proceed as Dockit SharePoint Manager Service application is running currently. Close all Dockit SharePoint Manager Service application instances and try again.", "Dockit SharePoint Manager Service Uninstall Wizard", _
                MessageBoxButtons.OK, MessageBoxIcon.Warning)

            e.Cancel = True
            Return
        End If

    End Sub


    ''' <summary>
    ''' Reads the executable's file version; a read failure leaves the result Nothing instead of
    ''' throwing.
    ''' </summary>
    Private Sub OnDockitSPMgrServiceCleanerGetVersionInfo()
        Dim assemblyVersionInfo As FileVersionInfo = Nothing

        Try

            assemblyVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)
        Catch ex As Exception
            assemblyVersionInfo = Nothing
        End Try


    End Sub

    Private Function InitializeLogging() As Boolean
        Dim loggingSucceded As Boolean = False
        Try
            Dim errorLogDirectoryPath As String = String.Format("{0}\\{1}\\Log", "C:\\Users\\Public\\Documents", "Dockit SharePoint Manager Service")
            Dim versionInformation As New Dictionary(Of String, String)


            If Not Directory.Exists(errorLogDirectoryPath) Then
                Directory.CreateDirectory(errorLogDirectoryPath)
            End If

            versionInformation.Add("Name", "Dockit SharePoint Manager Service")
            versionInformation.Add("Version", "1.0.0.0")
            Pelvera.Office.Application.Logging.ErrorLog.InitializeErrorLog(errorLogDirectoryPath, "Dockit SharePoint Manager Service", versionInformation)
            loggingSucceded = True
        Catch ex As Exception
            loggingSucceded = False
        End Try

        Return loggingSucceded
    End Function

    ''' <summary>
    ''' Returns True when at least one process has either service name; the console name is queried
    ''' only if the service name matched none.
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean
        Dim processCollection() As Process
        Dim applicationInstanceRunning As Boolean = False

        processCollection = Nothing
        Try

            processCollection = Process.GetProcessesByName("DockitSPMgrService")
            If Not processCollection Is Nothing AndAlso processCollection.Length > 0 Then
                applicationInstanceRunning = True
            Else
                processCollection = Nothing
                processCollection = Process.GetProcessesByName("DockitSPMgrServiceConsole")
                If Not processCollection Is Nothing AndAlso processCollection.Length > 0 Then
                    applicationInstanceRunning = True
                End If
            End If
            processCollection = Nothing
        Catch ex As InvalidOperationException
            ' A failed enumeration counts as running, so startup is cancelled rather than
            ' uninstalling beside a process that may still be live.
            applicationInstanceRunning = True
            ErrorLog.ActiveErrorLogWriter.LogError("Startup", "EnsureApplicationInstanceRunning", ex.Message)
        Catch ex As Exception
            applicationInstanceRunning = True
            ErrorLog.ActiveErrorLogWriter.LogError("Startup", "EnsureApplicationInstanceRunning", ex.Message)
        End Try
        Return applicationInstanceRunning
    End Function

    ''' <summary>
    ''' Shows the exception message and logs it when a writer exists; anything thrown while
    ''' reporting is swallowed so the handler never raises another exception.
    ''' </summary>
    Private Sub OnThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Dim ex As Exception

        Try

            ex = e.Exception

            MessageBox.Show("The following error occurred: " & ControlChars.CrLf & ControlChars.CrLf & ex.Message, "Dockit SharePoint Manager Service Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            If (Not ErrorLog.ActiveErrorLogWriter Is Nothing) Then

                ErrorLog.ActiveErrorLogWriter.LogError("Startup", "OnThreadException", ex.Message)
            End If
        Catch e1 As Exception
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Handles exceptions that escape the application, reporting them like OnThreadException under
    ''' the same "Startup" log category.
    ''' </summary>
    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Dim ex As Exception

        Try

            ex = e.Exception

            MessageBox.Show("An unhandled exception occurred: " & ControlChars.CrLf & ControlChars.CrLf & ex.Message, "Dockit SharePoint Manager Service Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            If Not (ErrorLog.ActiveErrorLogWriter Is Nothing) Then

                ErrorLog.ActiveErrorLogWriter.LogError("Startup", "OnUnhandledException", ex.Message)
            End If
        Catch e1 As Exception
        Finally

        End Try
    End Sub


End Class

End Namespace
