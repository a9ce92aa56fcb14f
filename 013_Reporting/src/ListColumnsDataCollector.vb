' Writes one row for each qualifying column of a SharePoint list into the ReportListColumns table.
' The constructor loads that table through a SqlDataAdapter whose insert command comes from
' SqlCommandBuilder, which gives the DataTable its column layout. CollectReportData walks the
' list's fields and fills a row for each field that CommonFunctions.IsProperField accepts. It
' saves each row at once with Update and then clears the table. Every row carries the manager's
' JobID, and a cancel request stops the walk between fields while rows already saved stay in
' place.
Imports Pelvera.DockitSPMgrService.Reporting
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Public Class ListColumnsDataCollector
    Implements ICollectReport
    Private _manager As IReportManager
    Private _dt As New DataTable
    Private _adp As New SqlDataAdapter
    ''' <summary>
    ''' Fill loads the existing rows as Unchanged, so Update sends only rows added later, and the
    ''' first Rows.Clear drops the loaded rows from memory.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        Dim _cn As New SqlConnection(_manager.ConnectionString)
        _dt = New DataTable
        _adp = New SqlDataAdapter("Select * from ReportListColumns", _manager.ConnectionString)
        Dim cb As New SqlCommandBuilder(_adp)
        _adp.InsertCommand = cb.GetInsertCommand()
        _adp.Fill(_dt)
    End Sub
#Region "ICollectReport Members"

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
            Dim objCommonFunctions As New CommonFunctions
            Dim fieldCollection As SPFieldCollection = list.Fields
            Dim field As SPField
            For Each field In fieldCollection
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                If objCommonFunctions.IsProperField(field) Then
                    Dim dr As DataRow = _dt.NewRow()
                    dr("List_Url") = web.Url & "/" & list.RootFolder.Url
                    dr("base_Template") = list.BaseTemplate.ToString()
                    dr("list_Name") = list.Title
                    ' The web ID is tested first, so a SourceId containing both IDs counts as a
                    ' site column, and one containing neither is labelled Auto.
                    If field.SourceId.ToString.Contains(web.ID.ToString()) Then
                        dr("column_Source") = "Site Column"
                    ElseIf field.SourceId.ToString.Contains(list.ID.ToString()) Then
                        dr("column_Source") = "List Column"
                    Else
                        dr("column_Source") = "Auto"
                    End If

                    dr("column_Name") = field.Title
                    dr("type") = field.Type.ToString()
                    dr("description") = field.Description
                    dr("required") = field.Required
                    dr("JobID") = _manager.JobID
                    dr("enforce_Unique_Values") = IIf(field.EnforceUniqueValues, "Yes", "No")
                    dr("default_Value") = field.DefaultValue
                    dr("read_Only_Field") = IIf(field.ReadOnlyField, "Yes", "No")
                    dr("version") = field.Version
                    _dt.Rows.Add(dr)
                    If dr IsNot Nothing Then
                        dr = Nothing
                    End If
                    ' Saving per row means rows written before a failing field are already in the
                    ' database.
                    _adp.Update(_dt)
                    _dt.Rows.Clear()
                End If

            Next
            fieldCollection = Nothing
        Catch ex As Exception
            ' Drops the failed row so no later Update resends it; the list's remaining fields are
            ' skipped because the catch lies outside the loop.
            _dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListColumnsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

End Class
