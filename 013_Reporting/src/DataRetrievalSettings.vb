' Records the data retrieval service settings of each web application in the farm's content
' service, followed by Central Administration, in the ReportDataRetrievalSettings table.
' GetWebApplicationDataRetrievalSettingsInformation walks the web applications and reports
' progress through the manager's ProcessUpdater. It passes each web application to
' WriteWebApplicationDataRetrievalSettingsInfoIntoDB, which builds one row and writes it at once.
' iProgressCounter is shared between these calls and counts the web applications reported so far.
' The constructor fills the DataTable to get its columns and derives the INSERT command with a
' SqlCommandBuilder.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class DataRetrievalSettings
    Implements ICollectReport
    Private _reportManager As IReportManager
    Private dtReportDataRetrievalServicesInfo As New DataTable()
    Private dataAdapter As New SqlDataAdapter()
    Private _connection As SqlConnection
    Private objCommonFunctions As New CommonFunctions()
    ''' <summary>
    ''' Nothing resets this counter, so a second CollectReportData call on the same instance
    ''' continues from the previous total.
    ''' </summary>
    Private iProgressCounter As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        dtReportDataRetrievalServicesInfo = New DataTable()
        ' The adapter opens its own connection from the connection string for Fill and Update.
        dataAdapter = New SqlDataAdapter("Select * from ReportDataRetrievalSettings", _reportManager.ConnectionString)
        Dim cb As New SqlCommandBuilder(dataAdapter)
        dataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Existing rows are loaded as Unchanged, so Update inserts only the row added for each web
        ' application.
        dataAdapter.Fill(dtReportDataRetrievalServicesInfo)
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            GetWebApplicationDataRetrievalSettingsInformation()
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataRetrievalSettings", "CollectReportData()", exception.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, exception.Message})
        End Try
    End Sub

    Private Sub GetWebApplicationDataRetrievalSettingsInformation()
        Dim objWebapps As SPWebApplicationCollection
        Dim objWebapp As SPWebApplication
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            objWebapps = SPWebService.ContentService.WebApplications

            If objWebapps IsNot Nothing Then
                For Each objWebapp In objWebapps
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    iProgressCounter += 1
                    ' The total is Count + 1 because Central Administration is reported after the
                    ' loop. With 3 web applications, the progress reads 1, 2 and 3 of 4, and then
                    ' 4 of 4.
                    _reportManager.ProcessUpdater(objWebapp.Name, "", "", objWebapps.Count + 1, iProgressCounter, 0, 0, _reportManager.JobID)
                    WriteWebApplicationDataRetrievalSettingsInfoIntoDB(objWebapp)
                Next
                objWebapp = Nothing

                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                ' Central Administration is not taken from ContentService.WebApplications, so it
                ' is handled here as the last step. If objWebapps was Nothing, it is not reported
                ' either.
                objWebapp = SPAdministrationWebApplication.Local
                iProgressCounter += 1
                _reportManager.ProcessUpdater(objWebapp.Name, "", "", objWebapps.Count + 1, iProgressCounter, 0, 0, _reportManager.JobID)
                WriteWebApplicationDataRetrievalSettingsInfoIntoDB(objWebapp)
                objWebapps = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataRetrievalSettings", "GetWebApplicationDataRetrievalSettingsInformation()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub

    Private Sub WriteWebApplicationDataRetrievalSettingsInfoIntoDB(ByVal WA As SPWebApplication)
        Dim zone As SPUrlZone

        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            If WA IsNot Nothing Then
                ' The zone is used only to build the Central Administration display name below.
                zone = CommonFunctions.FindUrlZone(_reportManager.Url)
                Dim I As Integer = WA.DataRetrievalProvider.OleDbProviders.Count
                Dim x As Integer
                Dim str As String = ""
                ' Joins the OLE DB provider names with a comma and space. For providers A and B,
                ' the loop gives "A, B, " and the trailing separator is cut below, leaving "A, B".
                ' With no providers, str stays empty.
                For x = 0 To (I - 1)
                    str = str + WA.DataRetrievalProvider.OleDbProviders.Item(x) + ", "
                Next
                If str.EndsWith(", ") Then
                    ' Mid is 1-based, so this keeps everything except the last two characters.
                    str = Mid(str, 1, Len(str) - 2)
                End If
                Dim dr As DataRow = dtReportDataRetrievalServicesInfo.NewRow()

                ' A cancel at this point drops the row before it is added, so nothing is left in
                ' the table.
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                If WA.IsAdministrationWebApplication = True Then
                    dr("Web_Application") = objCommonFunctions.GetCentralAdminName(WA.GetResponseUri(zone).ToString())
                Else
                    dr("Web_Application") = WA.Name
                End If

                dr("Inherit_Central_Admin_Settings") = WA.InheritDataRetrievalSettings
                dr("Data_Retrieval_Services") = str
                dr("Limit_Response_Size") = CDbl(WA.DataRetrievalProvider.MaximumResponseSize)
                dr("Data_Source_Timeout") = WA.DataRetrievalProvider.RequestTimeout
                dr("Services_Enabled") = WA.DataRetrievalProvider.Enabled
                dr("Update_Support_Enabled") = WA.DataRetrievalProvider.UpdateAllowed
                dr("JobID") = _reportManager.JobID
                dtReportDataRetrievalServicesInfo.Rows.Add(dr)
                If dr IsNot Nothing Then dr = Nothing
                ' An Update failure is not caught here. The Finally clears the table first, and
                ' then the outer Catch logs the failure under this method's name.
                Try
                    dataAdapter.Update(dtReportDataRetrievalServicesInfo)
                Finally
                    dtReportDataRetrievalServicesInfo.Rows.Clear()
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataRetrievalSettings", "WriteWebApplicationDataRetrievalSettingsInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub

End Class
