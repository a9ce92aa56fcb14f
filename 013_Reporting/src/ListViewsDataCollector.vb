' Writes one row per titled view of a list into ReportListViews. Each row records the view's name,
' type, default flag, inline editing, item checkboxes, paging and row limit, along with the list's
' URL, template and title. The constructor loads the table for its columns and insert command.
' CollectReportData checks the cancel flag before the loop and before each view. It inserts each
' row with Update and clears the table afterwards.
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListViewsDataCollector
    Implements ICollectReport
    Private _manager As IReportManager

    Dim dt As New DataTable
    Dim dad As New SqlDataAdapter
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        Me._manager.Category = "List"
        Dim conn As New SqlConnection(_manager.ConnectionString)
        dt = New DataTable()
        dad = New SqlDataAdapter("Select * from ReportListViews", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(dad)
        dad.InsertCommand = cb.GetInsertCommand
        dad.Fill(dt)
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            Dim views As Microsoft.SharePoint.SPViewCollection = list.Views()


            For Each view As Microsoft.SharePoint.SPView In views

                If _manager.IsCancelRequested(_manager.JobID) Then
                    Return
                End If
                ' Views with an empty title produce no row.
                If view.Title.ToString() <> "" Then
                    Dim dr As DataRow
                    dr = dt.NewRow()
                    dr("List_Url") = web.Url + "/" + list.RootFolder.Url
                    dr("base_Template") = list.BaseTemplate.ToString()
                    dr("list_Name") = list.Title()
                    dr("view_Name") = view.Title()
                    dr("view_Type") = (view.Type)
                    dr("default_View") = view.DefaultView()
                    ' InlineEdit is a string and must equal "TRUE" exactly; any other value,
                    ' including another casing, is reported as Disabled. The two Boolean flags
                    ' below are turned into the same Enabled/Disabled text.
                    dr("allow_Inline_Editing") = IIf(view.InlineEdit = "TRUE", "Enabled", "Disabled")
                    dr("allow_Individual_Item_Checkboxes") = IIf(view.TabularView = True, "Enabled", "Disabled")
                    dr("display_Items_In_Batches") = IIf(view.Paged = True, "Enabled", "Disabled")
                    dr("number_Of_Items_To_Display") = view.RowLimit
                    dr("JobID") = _manager.JobID
                    dt.Rows.Add(dr)
                    If Not (dr Is Nothing) Then
                        dr = Nothing
                    End If
                    ' Each row is inserted as soon as it is built. Clearing the table means the
                    ' next Update sends only the next view's row.
                    dad.Update(dt)
                    dt.Rows.Clear()

                End If
            Next
            views = Nothing
        Catch ex As Exception
            ' An error stops the remaining views of this list, but rows already inserted stay. The
            ' error is written to both the error log and the job's report log.
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewsDataCollector", "CollectReportData()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub
End Class
