' Records every checked-out file in a SharePoint document library as one row in the
' ReportCheckedOutDocumentsLibraryOnly table. The constructor prepares a data adapter with a
' generated insert command and a DataTable that carries the table's schema. CollectReportData
' starts at the list's root folder, and WriteListCheckedOutDocumentsInfoIntoDB walks its files and
' then recurses into each subfolder. Each matching file is inserted at once, and the in-memory
' table is then emptied. Cancellation is checked before every file and subfolder, and errors are
' written to the job log and the error log instead of being thrown.
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging


Public Class CheckedOutDocumentsLibraryOnlyDataCollector
    Implements ICollectReport
    Private _report As IReportManager
    Private _datatable As New DataTable()
    Private adp As New SqlClient.SqlDataAdapter
    Private con As SqlClient.SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions()
    Public Sub New(ByVal manager As IReportManager)
        _report = manager
        _report.Category = "List"
        con = New SqlClient.SqlConnection(_report.ConnectionString)
        _datatable = New DataTable()
        ' Fill loads the table's columns and existing rows; Update later inserts only rows added
        ' afterwards, since filled rows stay Unchanged.
        adp = New SqlClient.SqlDataAdapter("Select * from ReportCheckedOutDocumentsLibraryOnly", _report.ConnectionString)
        Dim builder As SqlClient.SqlCommandBuilder
        builder = New SqlClient.SqlCommandBuilder(adp)
        adp.InsertCommand = builder.GetInsertCommand()
        adp.Fill(_datatable)
    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _report.IsCancelRequested(_report.JobID) Then Exit Sub
            ' A call without a list fails here on list.RootFolder and is logged by the Catch
            ' below.
            WriteListCheckedOutDocumentsInfoIntoDB(web, list.RootFolder)
        Catch ex As Exception
            _report._reportLogWriter.WriteToLog(_report.JobID.ToString(), _report.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckedOutDocumentsLibraryOnlyDataCollector", "CollectReportData()", {web.Url, ex.Message})
        End Try
    End Sub
    Private Sub WriteListCheckedOutDocumentsInfoIntoDB(ByVal web As SPWeb, ByVal splist As SPFolder)
        Try
            Dim objSPFileCol As SPFileCollection = splist.Files
            Dim objFile As SPFile
            Dim row As DataRow
            Dim objSubFolder As SPFolder
            'Loop through the Files in the list and get the Checked out document Details
            For Each objFile In objSPFileCol
                If _report.IsCancelRequested(_report.JobID) Then Exit Sub
                If objFile.CheckOutType <> SPFile.SPCheckOutType.None Then
                    row = _datatable.NewRow()
                    row.Item("Item_URL") = web.Url & "/" & objFile.Url
                    row.Item("Created_By") = objFile.Author.LoginName
                    ' File times are converted from UTC to the web's regional time zone.
                    row.Item("Created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(objFile.TimeCreated)
                    ' Size is in megabytes, e.g. 1,572,864 bytes / 1,048,576 = 1.5, giving
                    ' "1.500"; below 1 MB the "#" drops the leading zero, as in ".500".
                    row.Item("Size") = Format((objFile.TotalLength) / (1024 * 1024), "#.000")
                    row.Item("JobID") = _report.JobID
                    row.Item("Checked_Out_By") = objFile.CheckedOutByUser.LoginName
                    row.Item("Checked_Out_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(objFile.CheckedOutDate)
                    row.Item("Check_Out_Status") = objFile.CheckOutType.ToString()
                    _datatable.Rows.Add(row)

                    If (row IsNot Nothing) Then
                        row = Nothing
                    End If
                    Try
                        ' Each file is inserted on its own, and Finally empties the table so no
                        ' row is sent twice, even when the insert throws.
                        adp.Update(_datatable)
                    Finally
                        _datatable.Rows.Clear()
                    End Try
                End If

            Next
            'Check for Files inside SubFolders
            For Each objSubFolder In splist.SubFolders
                If _report.IsCancelRequested(_report.JobID) Then Exit Sub
                ' Each recursive call has its own Catch, so a failure inside one subfolder does
                ' not stop its sibling folders.
                WriteListCheckedOutDocumentsInfoIntoDB(web, objSubFolder)
            Next

        Catch ex As Exception
            ' Any failure ends the walk of the current folder, including its remaining files and
            ' subfolders.
            _report._reportLogWriter.WriteToLog(_report.JobID.ToString(), _report.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckedOutDocumentsLibraryOnlyDataCollector", "WriteListCheckedOutDocumentsInfoIntoDB()", {web.Url, ex.Message})
        End Try
    End Sub


End Class
