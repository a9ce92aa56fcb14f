' Writes one row for each list template available on a web to the ReportListTemplates table,
' tagged with the web's URL and title and the current job. The constructor opens and closes a
' connection once, then fills a DataTable to get the table's columns and builds the INSERT
' command. WriteListTemplatesInfoIntoDB adds, inserts and clears one row per template. A single
' Try block covers the whole loop, so any failure stops the remaining templates of that web and is
' logged.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

''' <summary> 
''' Provides essential functions for data collection 
''' </summary> 
Public Class ListTemplatesDataCollector
    Implements ICollectReport
    Private _reportManager As IReportManager
    Private dtSiteListTemplateReportInfo As New DataTable()
    Private dataAdapter As New SqlClient.SqlDataAdapter()
    Private _connection As SqlClient.SqlConnection
    Private objCommonFunctions As New CommonFunctions()

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        _connection = New SqlClient.SqlConnection(_reportManager.ConnectionString)
        ' Opening and closing at once makes the constructor throw if the connection string cannot
        ' reach the server, before any data is read.
        _connection.Open()
        _connection.Close()
        dtSiteListTemplateReportInfo = New DataTable()
        dataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportListTemplates", _reportManager.ConnectionString)
        Dim cb As New SqlClient.SqlCommandBuilder(dataAdapter)
        dataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Existing rows are loaded as Unchanged, so Update inserts only the template rows added
        ' later.
        dataAdapter.Fill(dtSiteListTemplateReportInfo)
    End Sub

    ''' <summary> 
    ''' Write List templates report info to DB 
    ''' </summary> 
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Only the web argument is used; if it is Nothing, the template lookup throws and the
            ' error is logged.
            WriteListTemplatesInfoIntoDB(web)
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListTemplatesDataCollector", "CollectReportData()", exception.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, exception.Message})
        End Try
    End Sub

    Private Sub WriteListTemplatesInfoIntoDB(ByVal spWeb As SPWeb)
        Dim spListTemplateCollection As SPListTemplateCollection
        Dim spListTemplate As SPListTemplate
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' ListTemplates returns the templates available on this web, so each web passed in
            ' produces its own set of rows.
            spListTemplateCollection = spWeb.ListTemplates
            For Each spListTemplate In spListTemplateCollection
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                Dim dr As DataRow = dtSiteListTemplateReportInfo.NewRow()
                dr("Web_URL") = spWeb.Url
                dr("Web_Title") = spWeb.Title
                dr("List_Template") = spListTemplate.Name
                dr("Internal_Name") = spListTemplate.InternalName
                dr("Description") = spListTemplate.Description
                dr("Document_Template") = spListTemplate.DocumentTemplate
                dr("Type") = spListTemplate.Type.ToString()
                dr("Base_Type") = spListTemplate.BaseType.ToString()
                dr("Category_Type") = spListTemplate.CategoryType.ToString()
                dr("On_Quick_Launch") = spListTemplate.OnQuickLaunch
                dr("Is_Custom_Template") = spListTemplate.IsCustomTemplate
                dr("JobID") = _reportManager.JobID
                dtSiteListTemplateReportInfo.Rows.Add(dr)
                If dr IsNot Nothing Then dr = Nothing
                ' Each template is inserted as soon as its row is built, and the table is then
                ' cleared so the next Update sends only the next template.
                dataAdapter.Update(dtSiteListTemplateReportInfo)
                dtSiteListTemplateReportInfo.Rows.Clear()
            Next
            spListTemplateCollection = Nothing
        Catch ex As Exception
            ' Clears a row left behind by a failed Update before the error is logged.
            dtSiteListTemplateReportInfo.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListTemplatesDataCollector", "WriteListTemplatesInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub
End Class
