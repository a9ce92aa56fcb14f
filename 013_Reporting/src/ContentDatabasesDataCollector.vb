' Records every content database in the farm into the ReportContentDatabases SQL table, one row
' per database for the current job. CollectReportData uses the web it is given only for error
' logging. It walks all web applications of the content service and then the local central
' administration application, reporting progress before each one and passing each to
' WriteWebApplicationContentDatabaseInfoIntoDB. That method builds a row per database, saves it
' through the adapter prepared in the constructor, then clears the working table. Cancellation is
' checked before each application and each database, and errors are logged rather than rethrown.
Imports System
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging

''' <summary>
''' Represents ContentDatabases Report for admin
''' </summary>
Public Class ContentDatabasesDataCollector
    Implements ICollectReport

#Region "Private class varibles"

    ''' <summary>
    ''' URL taken from the report manager; its zone decides which URL is used to name the central
    ''' administration application.
    ''' </summary>
    Private AdminwebUrl As String
    Private _CommonFunctions As IReportManager
    Private _dtContentDatabasesTable As DataTable
    Private _sqlAdcontentDatabasesTable As SqlDataAdapter
    ' Counter used for tracking the number of web applications of the web farm processed so far
    'This will update the ui when each web application traversing for information collection
    Dim countweb As Integer = 0
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ContentDatabasesDataCollector"/> class.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        ' The constructor has no Try, so a failing connection string or Fill propagates to whoever
        ' creates the collector.
        _CommonFunctions = manager
        _CommonFunctions.Category = "No Scope"
        Me.AdminwebUrl = _CommonFunctions.Url
        Dim myConn As New SqlConnection(_CommonFunctions.ConnectionString)
        _dtContentDatabasesTable = New DataTable
        _sqlAdcontentDatabasesTable = New SqlDataAdapter("Select * from ReportContentDatabases", _CommonFunctions.ConnectionString)
        Dim cb3 As New SqlCommandBuilder(_sqlAdcontentDatabasesTable)
        _sqlAdcontentDatabasesTable.InsertCommand = cb3.GetInsertCommand()
        ' Fill supplies the table's columns. Any existing rows stay Unchanged, are not written
        ' again, and are dropped by the first Clear.
        _sqlAdcontentDatabasesTable.Fill(_dtContentDatabasesTable)
    End Sub
#End Region

#Region "ICollectReport Members"
    ''' <summary>
    ''' Collects information from given web
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="list"></param>
    ''' <param name="listItem"></param>
    ''' <param name="webApp"></param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApp As SPWebApplication = Nothing) Implements [ICollectReport].CollectReportData
        Try
            If _CommonFunctions.IsCancelRequested(_CommonFunctions.JobID) = True Then
                Return
            Else
                ' The farm is enumerated from SPWebService.ContentService, regardless of which web
                ' was passed in.
                Dim webAppCollection As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
                Dim webApplication As SPWebApplication
                If _CommonFunctions.IsCancelRequested(_CommonFunctions.JobID) = True Then
                    Return
                End If
                If Not webAppCollection Is Nothing Then
                    For Each webApplication In webAppCollection
                        ' countweb is an instance field that is never reset, so a second call on
                        ' the same instance continues counting from where the first stopped.
                        countweb += 1
                        ' The total is Count + 1 because one more step follows the loop for the
                        ' central administration application; on a first call with three
                        ' applications, progress reads 1 of 4, 2 of 4, 3 of 4, then 4 of 4.
                        _CommonFunctions.ProcessUpdater(webApplication.Name, "", "", webAppCollection.Count + 1, countweb, 0, 0, _CommonFunctions.JobID)
                        If _CommonFunctions.IsCancelRequested(_CommonFunctions.JobID) = True Then
                            Return
                        End If
                        WriteWebApplicationContentDatabaseInfoIntoDB(webApplication)
                    Next
                    webApplication = Nothing
                    ' The local central administration application is processed last, outside the
                    ' loop.
                    webApplication = SPAdministrationWebApplication.Local
                    countweb += 1
                    _CommonFunctions.ProcessUpdater(webApplication.Name, "", "", webAppCollection.Count + 1, countweb, 0, 0, _CommonFunctions.JobID)
                    WriteWebApplicationContentDatabaseInfoIntoDB(webApplication)
                    webAppCollection = Nothing
                End If
            End If
        Catch ex As Exception
            ' An error here stops the remaining applications for this call; web.Url is logged only
            ' as context.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentDatabasesDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _CommonFunctions._reportLogWriter.WriteToLog(_CommonFunctions.JobID.ToString(), _CommonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteWebApplicationContentDatabaseInfoIntoDB(ByVal o As SPWebApplication)
        Try
            ' This instance is needed only for GetCentralAdminName; FindUrlZone is called on the
            ' type itself.
            Dim commonHelper As New CommonFunctions()
            If Not o Is Nothing Then

                If _CommonFunctions.IsCancelRequested(_CommonFunctions.JobID) = True Then
                    Return
                End If

                ' Computed once per application and used only when naming the central
                ' administration application.
                Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(AdminwebUrl)
                ' UInt64.MaxValue serves as a sentinel; together with 0 it marks a size that is
                ' stored as 0.
                Dim uiCurrent As UInt64 = UInt64.MaxValue
                Dim contentDatabaseCollection As SPContentDatabaseCollection = o.ContentDatabases

                For Each contentDatabase As SPContentDatabase In contentDatabaseCollection
                    If _CommonFunctions.IsCancelRequested(_CommonFunctions.JobID) = True Then
                        Return
                    End If

                    Dim diskSpaceRequired As UInt64 = 0
                    Dim row3 As DataRow = _dtContentDatabasesTable.NewRow()
                    ' The central administration application is named from its response URL in the
                    ' admin URL's zone; every other application uses its own Name.
                    If o.IsAdministrationWebApplication Then
                        row3("web_Application") = commonHelper.GetCentralAdminName(o.GetResponseUri(zone).ToString())
                    Else
                        row3("web_Application") = o.Name
                    End If
                    row3("database_Name") = contentDatabase.Name
                    row3("database_Status") = contentDatabase.Status.ToString()
                    row3("database_Server") = contentDatabase.Server
                    ' Booleans are stored as "Yes"/"No" text.
                    row3("exists_In_Farm") = IIf(contentDatabase.ExistsInFarm, "Yes", "No")
                    row3("attached_To_Farm") = IIf(contentDatabase.IsAttachedToFarm, "Yes", "No")
                    row3("current_Number_Of_Sites") = contentDatabase.CurrentSiteCount
                    row3("site_Level_Warning") = contentDatabase.WarningSiteCount
                    row3("maximum_Number_Of_Sites") = contentDatabase.MaximumSiteCount
                    diskSpaceRequired = contentDatabase.DiskSizeRequired
                    ' Bytes are converted to megabytes rounded to two places. For example,
                    ' 5,242,880 bytes gives 5, which is formatted as "5.00" and stored as 5.0, and
                    ' 786,432 bytes gives 0.75. The sentinel and 0 fall to the Else branch.
                    If diskSpaceRequired <> uiCurrent And diskSpaceRequired <> 0D Then
                        row3("disk_Size_Required_For_Backup") = CDbl(Format(diskSpaceRequired / 1048576, "#.00"))
                    Else
                        row3("disk_Size_Required_For_Backup") = 0
                    End If

                    row3("JobID") = _CommonFunctions.JobID
                    _dtContentDatabasesTable.Rows.Add(row3)
                    row3 = Nothing
                    ' Inserted per database, so Clear then drops only the one local row,
                    ' whether it was saved or not.
                    Try
                        _sqlAdcontentDatabasesTable.Update(_dtContentDatabasesTable)
                    Finally
                        _dtContentDatabasesTable.Rows.Clear()
                    End Try
                Next
                contentDatabaseCollection = Nothing
            End If
        Catch ex As Exception
            ' An error skips this application's remaining databases but is not rethrown, so the
            ' caller continues with the next application.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentDatabasesDataCollector", "WriteWebApplicationContentDatabaseInfoIntoDB()", New String() {o.Name, ex.Message})
            _CommonFunctions._reportLogWriter.WriteToLog(_CommonFunctions.JobID.ToString(), _CommonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
