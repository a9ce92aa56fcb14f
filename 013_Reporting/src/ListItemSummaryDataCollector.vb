' Writes one row per item of a list into the ReportListItemSummary table, and tags each row with
' the manager's job ID. The constructor loads that table through a SqlDataAdapter. This gives the
' DataTable its columns and gives the adapter a generated insert command. CollectReportData then
' builds a row for each item, inserts it with Update and clears the table before the next item.
' The cancel flag is checked before the loop and before each item, so a cancelled job keeps the
' rows already inserted.
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListItemSummaryDataCollector
    Implements ICollectReport
    Private _manager As IReportManager
    Dim dt As New DataTable
    Dim dad As New SqlDataAdapter
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        Me._manager.Category = "List"
        Dim conn As New SqlConnection(_manager.ConnectionString)
        dt = New DataTable()
        ' The Fill below gives dt the table's columns, which NewRow needs for the named fields set
        ' later, and the command builder derives its insert statement from this select.
        dad = New SqlDataAdapter("Select * from ReportListItemSummary", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(dad)
        dad.InsertCommand = cb.GetInsertCommand
        dad.Fill(dt)
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItems As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If

            ' list must be supplied even though the parameter is optional, because every value in
            ' the loop is read from it or its items.
            Dim items As SPListItemCollection = list.Items()
            Dim sharedObj As New CommonFunctions
            For Each item As SPListItem In items
                Dim dr As DataRow
                If _manager.IsCancelRequested(_manager.JobID) Then
                    Return
                End If
                dr = dt.NewRow()
                dr("base_Template") = list.BaseTemplate.ToString()
                If (sharedObj.IsLibrary(list)) Then
                    dr("item_Url") = web.Url + "/" + item.File.Url
                    dr("item_Name") = item.Name
                    If (item.File.Exists) Then
                        ' TotalLength is in bytes, and dividing by 1048576 gives megabytes. Format
                        ' rounds to three decimals and CDbl turns the text back into a number, so
                        ' 1572864 bytes gives 1.5.
                        dr("size") = CDbl(Format(item.File.TotalLength / 1048576, "#.000"))
                    Else
                        dr("size") = 0.0
                    End If
                Else
                    ' For lists that are not libraries, the URL is built from the list title and
                    ' the item title, not from a file path.
                    dr("item_Url") = web.Url + "/" + list.Title + "/" + item.Title
                    If (item.FileSystemObjectType = SPFileSystemObjectType.File) Then
                        dr("item_Name") = item.Title
                        If (Not item.Attachments Is Nothing) Then
                            dr("attachments") = item.Attachments.Count
                        Else
                            dr("attachments") = 0
                        End If
                    ElseIf (item.FileSystemObjectType = SPFileSystemObjectType.Folder) Then
                        dr("item_Name") = item.Name
                    End If
                    dr("size") = 0.0
                    Dim attachmentName As String = ""
                    ' The names are joined with commas only to tell whether any attachment exists,
                    ' and the joined text is never stored. Folder items skip the earlier branch,
                    ' so this is where they get an attachments value.
                    For Each attachment As String In item.Attachments
                        If String.IsNullOrEmpty(attachmentName) Then
                            attachmentName = attachment
                        Else
                            attachmentName = attachmentName + "," + attachment
                        End If

                    Next
                    If (attachmentName IsNot "") Then
                        dr("attachments") = item.Attachments.Count
                    End If

                End If

                ' Keeps the text after the first "#" of the Author value, so a value such as 5;#X
                ' gives X. With no "#", InStr returns 0 and Mid keeps the whole value.
                dr("created_By") = Mid(item.Item("Author").ToString(), InStr(item.Item("Author").ToString(), "#") + 1)
                dr("created_Date") = item.Item("Created")
                dr("modified_By") = Mid(item.Item("Editor").ToString(), InStr(item.Item("Editor").ToString(), "#") + 1)
                dr("modified_Date") = item.Item("Modified")
                dr("has_Published_Version") = IIf(item.HasPublishedVersion, "Yes", "No")
                If (Not item.ContentType Is Nothing) Then
                    dr("content_Type") = item.ContentType.Name()
                End If
                dr("JobID") = _manager.JobID
                dt.Rows.Add(dr)
                If Not (dr Is Nothing) Then
                    dr = Nothing
                End If
                ' Update sends only the row just added, using the insert command. Clearing
                ' afterwards stops the next Update from sending it again, so rows reach the
                ' database one at a time.
                dad.Update(dt)
                dt.Rows.Clear()
            Next
            items = Nothing
        Catch ex As Exception
            ' The row being built is dropped and the remaining items of this list are skipped. The
            ' error is written to both the error log and the job's report log.
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemSummaryDataCollector", "CollectReportData()", web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub
    
End Class
