Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging

Namespace My

Partial Friend Class MyApplication
    ''' <summary>
    ''' The database connection opened by CreateDatabaseInstance; Nothing while SQL Server cannot be reached.
    ''' </summary>
    Private _databaseInstance As SqlConnection

    ''' <summary>
    ''' Opens the service's database named by the DatabaseConnectionString setting before the application
    ''' files go. A failure is logged and leaves no instance, so the file cleanup still runs.
    ''' </summary>
    Friend Sub CreateDatabaseInstance()
        Try
            Me._databaseInstance = New SqlConnection(My.Settings.DatabaseConnectionString)
            Me._databaseInstance.Open()
        Catch ex As Exception
            Me._databaseInstance = Nothing
            If Not (ErrorLog.ActiveErrorLogWriter Is Nothing) Then
                ErrorLog.ActiveErrorLogWriter.LogError("Cleanup", "CreateDatabaseInstance", ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes the job information kept in the database (table Job, as the core library's SharePointContext builds it),
    ''' for a service that stays installed, and closes the instance.
    ''' </summary>
    Friend Sub InitializeDatabase()
        If Me._databaseInstance IsNot Nothing Then
            Global.UninstallWizard.Views.CleanupProcessView.ExecuteQuery("DELETE FROM Job", Me._databaseInstance, "InitializeDatabase")
            Me._databaseInstance.Close()
            Me._databaseInstance = Nothing
        End If
    End Sub
End Class

Partial Friend NotInheritable Class MySettings
    ''' <summary>
    ''' The SQL Server holding the service's job information; by default the one on this machine.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString), _
     Global.System.Configuration.DefaultSettingValueAttribute("Data Source=127.0.0.1,14330;Initial Catalog=DockitSPMgrService;User ID=sa;Password=sa")> _
    Public ReadOnly Property DatabaseConnectionString() As String
        Get
            Return CType(Me("DatabaseConnectionString"), String)
        End Get
    End Property
End Class

End Namespace
