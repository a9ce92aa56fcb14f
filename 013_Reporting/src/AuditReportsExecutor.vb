' Base for audit-driven report collectors: EnumerateAuditData asks the subclass for a query, reads
' matching entries from the list's audit log, or the web's when no list is given, and hands each
' entry to the subclass's ProcessAuditItem. A failed entry is logged and enumeration goes on.
Imports Microsoft.SharePoint

Public MustInherit Class AuditReportsExecutor

    ''' <summary>
    ''' Called first by EnumerateAuditData; the returned query goes straight to GetEntries.
    ''' </summary>
    Public MustOverride Function GetReportAuditQuery(web As SPWeb, list As SPList, auditEvent As SPAuditEventType) As SPAuditQuery

    ''' <summary>
    ''' Returning False makes EnumerateAuditData log the entry as not processed without stopping the
    ''' loop.
    ''' </summary>
    Public MustOverride Function ProcessAuditItem(web As SPWeb, list As SPList, item As SPAuditEntry) As Boolean

    ''' <summary>The list's item with this unique ID, or Nothing when the list holds none (deleted since).</summary>
    Protected Shared Function FindItemByUniqueId(ByVal list As SPList, ByVal id As Guid) As SPListItem
        Try
            Return list.GetItemByUniqueId(id)
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    Friend Sub EnumerateAuditData(web As SPWeb, list As SPList, auditEvent As SPAuditEventType)
        Dim auditQuery As SPAuditQuery
        Dim audit As SPAudit
        Dim entries As SPAuditEntryCollection
        Try
            auditQuery = GetReportAuditQuery(web, list, auditEvent)
            audit = Nothing
            If list Is Nothing Then
                audit = web.Audit
            Else
                audit = list.Audit
            End If
            entries = audit.GetEntries(auditQuery)
            If Not entries Is Nothing AndAlso entries.Count > 0 Then
                For Each entry As SPAuditEntry In entries
                    Dim location As String = "/" + entry.DocLocation
                    If Not list Is Nothing Then
                        ' With a list, AndAlso means entries whose location lies outside its root
                        ' folder are skipped without calling ProcessAuditItem.
                        If location.StartsWith(list.RootFolder.ServerRelativeUrl + "/", StringComparison.InvariantCultureIgnoreCase) AndAlso Not ProcessAuditItem(web, list, entry) Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditReportsExecutor", "Execute()", "This audit entry not processed", entry.DocLocation)
                        End If
                    ElseIf Not ProcessAuditItem(web, list, entry) Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditReportsExecutor", "Execute()", "This audit entry not processed", entry.DocLocation)
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception from the query, GetEntries or a processing call ends the whole
            ' enumeration here, unlike a False return.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditReportsExecutor", "EnumerateAuditData()", ex.Message)
        End Try
    End Sub
End Class
