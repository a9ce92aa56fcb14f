' Writes one database row per file extension blocked on a SharePoint web application, tagged with
' the current job ID and a display name for that application. The constructor loads the
' ReportBlockedFileTypes table through an adapter whose generated INSERT later pushes new rows.
' CollectReportData checks for cancellation and hands the web application to
' WriteBlockedFileTypesInformationIntoDB, which adds, saves and clears one row at a time. Errors
' are logged to both the error log and the manager's report log rather than thrown to the caller.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

''' <summary>
''' Collects Blocked File Types report information
''' </summary>
''' <remarks></remarks>
Public Class BlockedFileTypesDataCollector
	Implements ICollectReport

#Region "Global Variables"

	''' <summary>
	''' Reference of IReportMgr interface
	''' </summary>
	''' <remarks></remarks>
	Private _reportMgr As IReportManager
       ''' <summary>
       ''' DataTable to hold BlockedFiles information
       ''' </summary>
       ''' <remarks></remarks>
       Private _dtBlockedFiles As DataTable = New DataTable()
       ''' <summary>
       ''' SqlDataAdapter to initialize the dataset
       ''' </summary>
       ''' <remarks></remarks>
       Private _daBlockedFileTypes As SqlDataAdapter = New SqlDataAdapter()

       ''' <summary>
       ''' To hold connection object
       ''' </summary>
       ''' <remarks></remarks>
       Dim _conn As SqlConnection
       ''' <summary>
       ''' List of Urls
       ''' </summary>
       ''' <remarks></remarks>
       Public ListOfUrlToCalculateData As List(Of String) = New List(Of String)
       ''' <summary>
       ''' Reference to CommonFunctions
       ''' </summary>
       ''' <remarks></remarks>
       Private objCommonFunctions As CommonFunctions = New CommonFunctions()
#End Region

#Region "Constructor"

       ''' <summary>
       ''' Constructor
       ''' </summary>
       ''' <param name="manager">Manager instance</param>
       ''' <remarks></remarks>
       Public Sub New(ByVal manager As IReportManager)

           ' The manager is shared state: job ID, URL, connection string and cancel flag all come
           ' from it, and its Category is set to this collector's report kind here.
           _reportMgr = manager
           _reportMgr.Category = "Web Application"
           _conn = New SqlConnection(_reportMgr.ConnectionString)
           _dtBlockedFiles = New DataTable()

           ' Selecting every column lets Fill give the DataTable the schema that the row
           ' assignments below index by name; rows loaded by Fill are Unchanged, so Update does
           ' not send them back.
           _daBlockedFileTypes = New SqlDataAdapter("Select * from ReportBlockedFileTypes", _reportMgr.ConnectionString)
           Dim BlockedFileTypesCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_daBlockedFileTypes)
           _daBlockedFileTypes.InsertCommand = BlockedFileTypesCommandBuilder.GetInsertCommand()
           ' Nothing here is caught, so a database that cannot be reached makes construction
           ' itself fail.
           _daBlockedFileTypes.Fill(_dtBlockedFiles)
       End Sub

#End Region

#Region "Methods"

       ''' <summary>
       ''' Collects report information and add information into _dtBlockedFiles
       ''' </summary>
       ''' <param name="web">SPWeb object</param>
       ''' <param name="list">SPList object</param>
       ''' <param name="listItem">SPListItem object</param>
       ''' <param name="webApplication">SPWebApplication object</param>
       ''' <remarks></remarks>
       Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
           Try
               ' If webApplication is Nothing, the first property read in the write step fails
               ' inside its own Try and is logged there, so no rows are written.
               If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then Exit Sub
               WriteBlockedFileTypesInformationIntoDB(webApplication)
           Catch ex As Exception
               ErrorLog.ActiveErrorLogWriter.WriteToLog("BlockedFileTypesDataCollector", "CollectReportData()", web.Url, list.Title, ex.Message)
               _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
           End Try
       End Sub

       ''' <summary>
       ''' Add report information into database
       ''' </summary>
       ''' <param name="webApplication">SPWebApplication object</param>
       ''' <remarks></remarks>
       Private Sub WriteBlockedFileTypesInformationIntoDB(ByRef webApplication As Microsoft.SharePoint.Administration.SPWebApplication)
           Dim fileTypeList As Collection(Of String) = New Collection(Of String)()
           Dim strWebAppName As String = ""
           ' The zone comes from the manager's URL and is read outside the Try below, so a failure
           ' here reaches CollectReportData's handler instead.
           Dim oUrlZone As Microsoft.SharePoint.Administration.SPUrlZone = CommonFunctions.FindUrlZone(_reportMgr.Url)
           Try
               If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then Exit Sub
               ' Central administration is named by GetCentralAdminName from its response URI in
               ' that zone; any other web application reports its own Name.
               If webApplication.IsAdministrationWebApplication Then
                   strWebAppName = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(oUrlZone).ToString())
               Else
                   strWebAppName = webApplication.Name
               End If
               fileTypeList = webApplication.BlockedFileExtensions
               ' A missing or empty extension list writes nothing and logs nothing.
               If (Not fileTypeList Is Nothing) AndAlso (fileTypeList.Count > 0) Then
                   For Each fileType As String In fileTypeList
                       ' A cancel mid-loop keeps the rows already saved and skips the rest.
                       If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then Exit Sub
                       Dim row As DataRow = _dtBlockedFiles.NewRow()
                       row("JobId") = _reportMgr.JobID
                       row("WebApplication") = strWebAppName
                       row("BlockedFileTypes") = fileType

                       ' Add the row into the data table
                       _dtBlockedFiles.Rows.Add(row)
                       ' Update sends the single Added row through the INSERT, and the Finally
                       ' clears the table either way, so a failed row is not resent with the next.
                       ' The failure still reaches the outer Catch, which ends the loop and skips
                       ' the remaining extensions.
                       Try
                           _daBlockedFileTypes.Update(_dtBlockedFiles)
                       Finally
                           _dtBlockedFiles.Rows.Clear()
                       End Try
                       If Not row Is Nothing Then
                           row = Nothing
                       End If

                   Next
                   fileTypeList = Nothing
               End If
           Catch ex As Exception
               ErrorLog.ActiveErrorLogWriter.WriteToLog("BlockedFileTypesDataCollector", "WriteBlockedFileTypesInformationIntoDB()", ex.Message)
               _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
           Finally
               fileTypeList = Nothing
           End Try
       End Sub

#End Region

   End Class
