' Wizard page that runs the cleanup on a background thread and reports progress on the page. Start
' turns off Cancel, Finish and Back, asks Navigator to refresh the buttons, and starts a thread
' running DoCleanup. DoCleanup calls CleanTaskEntries, which acts only when CleanupWorkerFiles is
' set. Whatever happens, DoCleanup then sets Finish back on and calls the IFinishable wizard.
' Status text goes out through the ProcessStatusUpdate event, which this view handles itself and
' hands to the UI thread before updating its label and progress bar. The shared SQL helpers do
' nothing when the connection is Nothing or not open.
Imports Pelvera.Office.Application.UI
Imports System.Data.SqlClient
Imports System.Threading
Namespace UninstallWizard.Views
Friend Class CleanupProcessView
    Implements IWizardViewTransition, IProcessStatusUpdatable
    Dim cleanupSettings As TaskCleaner.CleanupSettings
    Private _wizard As UninstallWizard.Contracts.IFinishable
    Friend Sub New(ByVal name As String, ByVal cleanupSettings As TaskCleaner.CleanupSettings, ByVal wizard As UninstallWizard.Contracts.IFinishable)
        MyBase.New(name)

        Me.cleanupSettings = cleanupSettings
        Me._wizard = wizard
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return Me.bCanCancel
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            Return Me.bCanFinish
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return Me.bCanBack
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The button flags start as True so that all three buttons work before Start runs; Start sets
    ''' them to False, and only bCanFinish is set back, in DoCleanup.
    ''' </summary>
    Dim bCanCancel As Boolean = True
    Dim bCanFinish As Boolean = True
    Dim bCanBack As Boolean = True
    Dim tasksInfo As String = String.Empty
    Public Sub Start()
        Try

            CleanupProgress.Visible = True

            bCanCancel = False
            bCanFinish = False
            bCanBack = False

            'Disable the wizard buttons while the cleanup runs
            Navigator.SendInvalidateRequest(Me)
            ' Repaints at once so the disabled buttons and the visible progress bar show before
            ' the worker thread starts.
            Me.Refresh()

            Dim cleanupThread As New Thread(AddressOf DoCleanup)
            ' Start returns right after this, and the cleanup runs on this new thread, not on the
            ' UI thread.
            cleanupThread.Start()
        Catch ex As Exception
            Dim exMessage As String = String.Empty

            If ex.InnerException IsNot Nothing Then
                ' The inner exception message goes after a blank line, below the outer message, in
                ' the warning box.
                exMessage = vbCrLf & vbCrLf & ex.InnerException.Message
            End If

            MessageBox.Show(ex.Message & exMessage, "Dockit SharePoint Manager Service Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    Public Sub DoCleanup()
        Try

            ' Any exception thrown here is swallowed by the empty Catch, so the Finally block is
            ' always reached.
            CleanTaskEntries()

        Catch ex As Exception

        Finally
            bCanFinish = True
            ' Runs on the worker thread, after every cleanup outcome, success or failure.
            Me._wizard.Finish()
        End Try

    End Sub

#Region "Cleanup MEthods"
    Public Function CleanScheduledTasks() As Boolean

#Region "Local Variable Declarations"
        Dim tasksToClean As String()
        Dim singleTask As String
        Dim cleanupSuccess As Boolean = True
        Dim tasksInfo As String = String.Empty
#End Region
        If cleanupSettings.CleanupWorkerFiles = True Then
            Try
                OnProcessStatusUpdate("Cleaning up scheduled tasks...")
                'Clean up all  scheduled tasks if possible

#Region "Deleting Scheduled Task info from DB"
                tasksInfo = GetTasksFromDB()
                ' Example: "a|b" gives two tasks; GetTasksFromDB returns "", which splits into one
                ' empty element, so a status line is still posted but RemoveScheduledTask is
                ' skipped.
                tasksToClean = tasksInfo.Split("|"c)

                For Each singleTask In tasksToClean
                    OnProcessStatusUpdate(String.Format("Deleting scheduled task '{0}'", singleTask))
                    If Not String.IsNullOrEmpty(singleTask) Then
                        RemoveScheduledTask(singleTask)
                    End If
                Next singleTask
#End Region
            Catch ex As Exception
                ' Any failure stops the loop, and the method returns False; with
                ' CleanupWorkerFiles off, it returns True and does nothing.
                cleanupSuccess = False
                LogManager.GetLogger().Log("CleanUpProcessView", "CleanScheduledTasks", ex.Message)
            End Try
        End If

        Return cleanupSuccess
    End Function

    Public Sub CleanTaskEntries()
#Region "Local Variable Declaration"
        Dim TaskFolderPath, TaskTemplatesPath, TaskLogsPath, TaskPath As String
#End Region

        Try

#Region "Delete the Task files existing if all the tasks are not completed"
            If cleanupSettings.CleanupWorkerFiles = True Then
                ' The database instance is created before the Try, so a failure here goes to the
                ' outer Catch and skips the directory deletion and the Finally.
                My.Application.CreateDatabaseInstance()
                TaskFolderPath = ""
                TaskTemplatesPath = ""
                TaskLogsPath = ""
                TaskPath = ""
                Try
                    Dim programDir As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments), "Dockit SharePoint Manager Service")

                    If System.IO.Directory.Exists(programDir) Then
                        If System.IO.File.Exists(LogManager.GetLogger().GetLoggerFilePath()) Then
                            ' The logger is disposed first so that it lets go of its file before
                            ' the file is deleted.
                            LogManager.GetLogger().Dispose()
                            System.IO.File.Delete(LogManager.GetLogger().GetLoggerFilePath())
                        End If

                        ' The delete is recursive, so everything below the folder in Common
                        ' Documents is removed.
                        System.IO.Directory.Delete(programDir, True)
                    End If

#Region "Cleaning up Job Information from DB"
                    OnProcessStatusUpdate("Deleting tasks information...")

                    If cleanupSettings.UninstallProduct = False Then
                        ' The database is set up again only when the product stays installed.
                        My.Application.InitializeDatabase()
                    End If
#End Region

                Catch ex As Exception
                    LogManager.GetLogger().Log("CleanUpProcessView", "CleanTaskEntries", ex.Message)
                Finally

                    ' Resets the working directory to the Desktop whether or not the deletion
                    ' above succeeded.
                    System.Environment.CurrentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)

                End Try
            End If
#End Region
        Catch ex As Exception
            LogManager.GetLogger().Log("CleanUpProcessView", "CleanTaskEntries()", ex.Message)
        End Try

    End Sub

    Public Function DeleteAllApplicationDatabases(Optional ByVal DeleteAllDatatbases As Boolean = False) As Boolean

#Region "Local Variable Declarations"
        Dim deleteSuccess As Boolean = False
        Dim databaseNamesTable As New DataTable
#End Region

        ' Always returns False; the argument is not read.
        Return deleteSuccess

    End Function

    Public Shared Function ExecuteQuery(ByVal query As String, ByRef objcn As SqlConnection, Optional ByVal callingFunction As String = "") As Boolean

#Region "Local Variable Declarations"
        Dim success As Boolean = False
        Dim SQLCommand As New SqlCommand
#End Region

        Try


            ' Returns False with nothing run when the connection is Nothing or not open; SQL
            ' errors are logged with the query text and the calling function.
            If objcn IsNot Nothing Then
                If objcn.State = ConnectionState.Open Then
                    SQLCommand.CommandText = query
                    SQLCommand.Connection = objcn

                    SQLCommand.ExecuteNonQuery()
                    success = True

                    SQLCommand.CommandText = ""
                End If
            End If

        Catch ex As Exception
            LogManager.GetLogger().Log("CleanUpProcessView", "ExecuteQuery()", ex.Message + "-" + query, "Calling Function-" + callingFunction)

        Finally
            If SQLCommand IsNot Nothing Then
                SQLCommand = Nothing
            End If
        End Try
        Return success
    End Function


    Public Shared Function OpenQuery(ByVal query As String, ByRef objCn As SqlConnection, Optional ByVal callingFunction As String = "") As DataTable

        Dim sqlda As SqlDataAdapter
        Dim resultVariable As New DataTable

        Try

            ' Returns an empty DataTable, never Nothing, when the connection is missing or closed
            ' or the query fails.
            If objCn IsNot Nothing Then
                If objCn.State = ConnectionState.Open Then
                    sqlda = New SqlDataAdapter(query, objCn)
                    sqlda.Fill(resultVariable)

                End If
            End If

        Catch ex As Exception
            LogManager.GetLogger().Log("CleanUpProcessView", "OpenQuery()", ex.Message + " - " + query)
        Finally
            sqlda = Nothing
        End Try

        Return resultVariable
    End Function

    Public Shared Function OpenConnection(ByVal databaseName As String) As SqlConnection

        Dim SQLdbConnection As SqlConnection = Nothing
        ' Returns Nothing whatever databaseName is, so ExecuteQuery and OpenQuery given this
        ' connection do nothing.
        Return SQLdbConnection

    End Function

    Public Function GetTasksFromDB() As String

        Dim tasksInfoTable As New DataTable("TaskProperties")
        Dim tasksInformation As New DataSet
        Dim tasks As String = ""
        Dim connectionQuery As String = ""

        ' Always returns an empty string; see the Split example in CleanScheduledTasks.
        Return tasks
    End Function

    Private Function RemoveScheduledTask(ByVal strTaskTitle As String) As Boolean

        Dim removed As Boolean = False


        Return removed

    End Function
#End Region

    ''' <summary>
    ''' Pointing this WithEvents field at Me makes clsProcessStatusUpdate receive every event this
    ''' class raises.
    ''' </summary>
    Private WithEvents updatableObject As IProcessStatusUpdatable = Me
    Public Event ProcessStatusUpdate(ByVal sender As Object, ByVal e As ProcessStatusUpdateEventArgs) Implements IProcessStatusUpdatable.ProcessStatusUpdate
    Public Sub OnProcessStatusUpdate(ByVal statusText As String)
        RaiseEvent ProcessStatusUpdate(Me, New ProcessStatusUpdateEventArgs(statusText))
    End Sub
    Public Sub OnProcessStatusUpdate(ByVal statusText As String, ByVal percentageCompleted As Integer)
        RaiseEvent ProcessStatusUpdate(Me, New ProcessStatusUpdateEventArgs(statusText, percentageCompleted))
    End Sub
    Private Sub clsProcessStatusUpdate(ByVal sender As Object, ByVal e As ProcessStatusUpdateEventArgs) Handles updatableObject.ProcessStatusUpdate
        If Me.InvokeRequired Then
            ' Events can be raised on the worker thread, so the handler calls itself again on the
            ' UI thread through Invoke before it touches any controls.
            Me.Invoke(New MethodInvoker(Sub() clsProcessStatusUpdate(sender, e)))
            Return
        End If
        CleanupProcessLabel.Text = e.StatusText
        CleanupProcessLabel.Refresh()
        ' The single-argument OnProcessStatusUpdate overload builds its event args without a
        ' percentage.
        CleanupProgress.Value = e.PercentageCompleted
    End Sub

End Class
End Namespace
