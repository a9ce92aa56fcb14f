' Builds one summary row per SharePoint web and inserts it into the ReportSiteSummary table. The
' constructor loads that table through a data adapter whose insert command comes from a command
' builder. CollectReportData fills a new row from the web's site columns, sub-web count,
' content-database sizes and collection counts, then pushes it with Update. The table is cleared
' after every update, so each call that builds a row inserts only that row, and between calls the
' DataTable only holds the schema. GetContentTypeCount supplies the content-type figure, and both
' methods stop early when the report manager reports the job as cancelled.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.Web

Public Class SiteSummaryDataCollector
    Implements ICollectReport
    Dim _reportManager As IReportManager
    Dim objSiteSummaryData As New DataTable
    Dim objSiteSummaryDataAdapter As New SqlDataAdapter
    ''' <summary>
    ''' Fill gives the DataTable the column schema that the named row columns below rely on. It also
    ''' loads the existing rows in the Unchanged state, and Update never sends those rows again.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        Dim databaseConnection As New SqlConnection(_reportManager.ConnectionString)
        objSiteSummaryData = New DataTable
        objSiteSummaryDataAdapter = New SqlDataAdapter("Select * from " & "ReportSiteSummary", _reportManager.ConnectionString)
        Dim sqlCmdObj As New SqlCommandBuilder(objSiteSummaryDataAdapter)
        ' The command builder derives the INSERT from the SELECT * schema. Rows are only ever
        ' added here, so the insert command is the only one Update needs.
        objSiteSummaryDataAdapter.InsertCommand = sqlCmdObj.GetInsertCommand
        objSiteSummaryDataAdapter.Fill(objSiteSummaryData)
    End Sub
    ''' <summary>
    ''' Does nothing when the job is cancelled, when web is Nothing or when its URL fails
    ''' IsValidURL. Any exception is logged to both logs and no row is written.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            Dim commonfunctionsObj As New CommonFunctions(_reportManager)
            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Exit Sub
            If (web IsNot Nothing) Then
                If (CommonFunctions.IsValidURL(web.Url) = True) Then
                    Dim SubWebsCount As Long
                    Dim WebSize As Double
                    Dim siteColumnsCount As Integer = 0
                    Dim spfieldcollection As SPFieldCollection = web.Fields
                    ' Counts the site columns whose group is not _hidden and which IsProperField
                    ' accepts. The group is lower-cased before the compare, so _Hidden is excluded
                    ' too. A cancel during the loop abandons the whole row.
                    For Each spfield As SPField In spfieldcollection
                        If (_reportManager.IsCancelRequested(_reportManager.JobID)) = True Then Exit Sub
                        If spfield.Group.ToLower() <> "_hidden" Then
                            If commonfunctionsObj.IsProperField(spfield) Then
                                siteColumnsCount += 1
                            End If
                        End If
                    Next
                    commonfunctionsObj.GetSubWebsCount(web, SubWebsCount)
                    ' One is taken off any positive count, so a count of zero stays zero instead
                    ' of becoming -1.
                    If SubWebsCount > 0 Then SubWebsCount = SubWebsCount - 1

                    Dim objSiteSummaryDatarow As DataRow = Nothing
                    objSiteSummaryDatarow = objSiteSummaryData.NewRow()
                    objSiteSummaryDatarow("JobID") = _reportManager.JobID
                    objSiteSummaryDatarow("web_URL") = web.Url
                    objSiteSummaryDatarow("web_Title") = web.Title
                    objSiteSummaryDatarow("author") = web.Author.LoginName
                    objSiteSummaryDatarow("created_Date") = web.Created
                    objSiteSummaryDatarow("last_Item_Modified_Date") = web.LastItemModifiedDate
                    ' With an empty URL both size columns are left unset on the row.
                    If Not String.IsNullOrEmpty(web.Url) Then
                        Dim out_KB As Decimal = New Decimal()
                        out_KB = commonfunctionsObj.GetWebSizeFromContentDatabase(web, False)
                        Dim out_KB_Double As Double
                        ' A positive size is rounded to two decimals and stored as a Double, so
                        ' 1234.567 becomes 1234.57. A size of zero or less leaves out_KB_Double at
                        ' its default of 0.
                        If out_KB > 0 Then
                            Dim fractional_Part As Decimal = out_KB
                            If fractional_Part > 0 Then
                                fractional_Part = Decimal.Round(fractional_Part, 2)
                            End If
                            out_KB_Double = Convert.ToDouble(fractional_Part)
                        End If
                        objSiteSummaryDatarow("web_Size") = out_KB_Double
                        Dim out_KB1 = New Decimal()
                        ' The True argument gives the value stored as cumulative_Size, while the
                        ' False call above gave web_Size.
                        out_KB1 = commonfunctionsObj.GetWebSizeFromContentDatabase(web, True)
                        If out_KB1 > 0 Then
                            Dim fractional_Part As Decimal = out_KB1
                            If (fractional_Part > 0) Then
                                fractional_Part = System.Decimal.Round(fractional_Part, 2)
                            End If
                            out_KB_Double = Convert.ToDouble(fractional_Part)
                        End If
                        objSiteSummaryDatarow("cumulative_Size") = out_KB_Double
                        out_KB = New Decimal()
                    End If
                    objSiteSummaryDatarow("number_Of_Sub_Webs") = SubWebsCount
                    objSiteSummaryDatarow("number_Of_Users") = web.Users.Count
                    objSiteSummaryDatarow("number_Of_Groups") = web.Groups.Count
                    objSiteSummaryDatarow("number_Of_Lists") = web.Lists.Count
                    objSiteSummaryDatarow("number_Of_Alerts") = web.Alerts.Count
                    objSiteSummaryDatarow("number_Of_Content_Types") = GetContentTypeCount(web)
                    objSiteSummaryDatarow("number_Of_Site_Columns") = siteColumnsCount
                    ' Update sends only rows in the Added state, so it inserts just this row.
                    ' Rows.Clear records no deletions, so clearing afterwards keeps the next
                    ' call's Update from touching this row again.
                    objSiteSummaryData.Rows.Add(objSiteSummaryDatarow)
                    objSiteSummaryDataAdapter.Update(objSiteSummaryData)
                    objSiteSummaryData.Rows.Clear()
                    If objSiteSummaryDatarow IsNot Nothing Then
                        objSiteSummaryDatarow = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' Clearing drops a row that was added before Update failed, so a later call does not
            ' insert it.
            objSiteSummaryData.Rows.Clear()
            _reportManager._reportLogWriter.WriteToLog("SiteSummaryDataCollector", "CollectReportData()", {web.Url, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSummaryDataCollector", "CollectReportData()", {web.Url, ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Counts the web's content types whose group is not _hidden, compared lower-cased. On
    ''' cancellation or an exception it returns the count reached so far, so callers get a partial
    ''' figure instead of an error.
    ''' </summary>
    Public Function GetContentTypeCount(ByVal web As SPWeb) As Integer
        Dim returnCount As Integer = 0
        Try
            Dim spcontentTypeColl As SPContentTypeCollection = web.ContentTypes()
            For Each spctype As SPContentType In spcontentTypeColl
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return returnCount
                If spctype.Group.ToLower() <> "_hidden" Then
                    returnCount += 1
                End If
            Next
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog("SiteSummaryDataCollector", "GetContentTypeCount()", {web.Url, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSummaryDataCollector", "GetContentTypeCount()", {web.Url, ex.Message})
        End Try
        Return returnCount
    End Function

End Class
