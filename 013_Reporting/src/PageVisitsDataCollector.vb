' Copies page requests for the current job from ReportIISLogEntries into ReportPageVisits, one row
' per request, keeping only .aspx requests logged with a user name. The constructor loads
' ReportPageVisits through a SqlDataAdapter whose insert command comes from a SqlCommandBuilder,
' which gives dtablePageVisits that table's schema. CollectReportData fills a DataTable from the
' log entries and passes it, with the web application, to WritePageVisitsInfoIntoDB. That method
' adds, inserts and clears one row at a time.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.WebPartPages.Communication
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Permissions
Public Class PageVisitsDataCollector
    Implements ICollectReport
    Private reportManager As IReportManager
    ''' <summary>
    ''' Holds the ReportPageVisits schema. After the first Update it is cleared on every row, so
    ''' from then on it holds only the row being inserted.
    ''' </summary>
    Dim dtablePageVisits As New DataTable
    Dim daPageVisits As New SqlDataAdapter
    Dim sqlConnection1 As SqlConnection
    Dim objCommonFunctions As New CommonFunctions

    Public Sub New(ByVal manager As IReportManager)
        Me.reportManager = manager
        Me.reportManager.Category = "Web Application"
        sqlConnection1 = New SqlConnection(reportManager.ConnectionString) 'Core DATA
        dtablePageVisits = New DataTable
        daPageVisits = New SqlDataAdapter("Select * from ReportPageVisits", reportManager.ConnectionString) 'Core DATA
        Dim cmdBuilder As New SqlCommandBuilder(daPageVisits)
        daPageVisits.InsertCommand = cmdBuilder.GetInsertCommand()
        ' Fill loads every existing row as Unchanged, so Update never inserts them again, and the
        ' first Clear discards them.
        daPageVisits.Fill(dtablePageVisits) 'Fill Existing Records of ReportPageVisits Table Of SharePoint Core Data

    End Sub

    ''' <summary>
    ''' Of the optional parameters, only webApplication is used; web is used only in the error log
    ''' entry. If webApplication is Nothing and any log row exists, the first property access
    ''' throws, and WritePageVisitsInfoIntoDB logs the error.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            'Purpose of dTablewebappupload variable in retrieving entire rows of existing Page Visits data Which has been Collected In PageVisitsDataCollector Class
            Dim dTablewebappupload As New DataTable
            'Purpose of Da variable in Select Command in Order to Retrieve entire rows of page Visits data Which has been Collected In PageVisitsDataCollector Class
            Dim Da As New SqlDataAdapter
            Dim command As New SqlCommandBuilder
            sqlConnection1.Open()
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            ' Retrieving records from ReportIISLogEntries(2Runtime instance table)
            Using CMD3 As New SqlCommand("select uristem,username,cip,[date],[time]  from [dbo].[ReportIISLogEntries] where jobId =" & reportManager.JobID & " and uristem like '%.aspx' and username != '-'", sqlConnection1)
                ' The select order fixes the positions read later: 0 uristem, 1 username, 2 cip, 3
                ' date, 4 time. IIS W3C logs write '-' for anonymous requests, so only
                ' authenticated requests are kept.
                Da = New SqlDataAdapter(CMD3)
                command = New SqlCommandBuilder(Da)
                Da.Fill(dTablewebappupload) 'Entire Records are filled to dTablewebappupload variable based on Select Statement
            End Using
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            WritePageVisitsInfoIntoDB(webApplication, dTablewebappupload)
            sqlConnection1.Close()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageVisitsDataCollector", "CollectReportData()", web.Url, ex.Message)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Public Sub WritePageVisitsInfoIntoDB(ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal dTable As DataTable)
        Dim dToaddtoTable As DataRow
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            Dim rows As DataRowCollection
            rows = dTable.Rows
            ' The zone is resolved once from the manager URL and used both for the central
            ' administration name and for Site_URL.
            Dim zone As Microsoft.SharePoint.Administration.SPUrlZone = CommonFunctions.FindUrlZone(reportManager.Url)
            For Each row As DataRow In rows
                If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                    Exit Sub
                End If
                dToaddtoTable = dtablePageVisits.NewRow
                If webApplication.IsAdministrationWebApplication Then
                    dToaddtoTable("Web_Application") = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(zone).ToString())
                Else
                    dToaddtoTable("Web_Application") = webApplication.Name
                End If
                dToaddtoTable("Site_URL") = webApplication.GetResponseUri(zone).ToString
                dToaddtoTable("Page_URL") = row.Item(0)
                dToaddtoTable("User") = row.Item(1)
                dToaddtoTable("Client_IP_Address") = row.Item(2)
                ' Joins the date and time texts into one value. ToLocalTime treats the parsed
                ' value as UTC when converting it.
                dToaddtoTable("Visited_Date") = TimeZone.CurrentTimeZone.ToLocalTime(Convert.ToDateTime(row.Item(3) + " " + row.Item(4)))
                dToaddtoTable("JobID") = reportManager.JobID
                dtablePageVisits.Rows.Add(dToaddtoTable)
                If Not dToaddtoTable Is Nothing Then
                    dToaddtoTable = Nothing
                End If
                ' Update inserts only the newly added row. Finally clears the table even if the
                ' insert fails; the exception then leaves the loop through the outer Catch, and
                ' rows already inserted stay in the database.
                Try
                    daPageVisits.Update(dtablePageVisits)
                Finally
                    dtablePageVisits.Rows.Clear()
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageVisitsDataCollector", "WritePageVisitsInfoIntoDB()", dTable.Rows.Count, ex.Message)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
