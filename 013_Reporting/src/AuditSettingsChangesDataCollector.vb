' Records changes to a site's audit settings in the ReportAuditSettingsChanges table, one database
' row per audit-mask-change entry. CollectReportData passes the AuditMaskChange event to the
' inherited EnumerateAuditData. GetReportAuditQuery returns the date-bounded query and also fills
' _settingsTable with every mask change of the web, each decoded into readable text and paired
' with the text of the change before it. ProcessAuditItem writes one row per entry and copies old
' and new settings from the _settingsTable row with the same local Occurred text, so
' GetReportAuditQuery must run for a web before its entries are processed. Mask decoding shares
' _AuditMaskNumberList and _mapAuditMaskNumberAndEquivalentSettings, and both are cleared before
' each decode.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Xml
Imports Pelvera.DockitSPMgrService.ActiveDirectory
Imports System.Data
Public Class AuditSettingsChangesDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    Private _manager As IReportManager
    ''' <summary>
    ''' Gets the column schema of ReportAuditSettingsChanges from Fill in the constructor. Each
    ''' processed entry adds one row here, which is inserted and then cleared.
    ''' </summary>
    Private _dtAudit As New DataTable
    Private _adpt As New SqlDataAdapter
    Private _SqlCon As SqlConnection
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Lookup built by GetReportAuditQuery, holding Occurred (local time as text), Old Settings and
    ''' New Settings for each mask change of the current web.
    ''' </summary>
    Private _settingsTable As New DataTable

    Private auditObj As SPAudit = Nothing
    Dim auditQueryObj As SPAuditQuery = Nothing
    Dim auditEntryCollection As SPAuditEntryCollection = Nothing
    ''' <summary>
    ''' Keys of the description map that a non-exact mask has been split into.
    ''' AuditMaskNumberEquivalentSettings and ValidateNumber fill it, and it is cleared before each
    ''' decode.
    ''' </summary>
    Private _AuditMaskNumberList As New List(Of Integer)
    ''' <summary>
    ''' Maps a mask value to its description. Every decode refills it with Add, so it must be empty
    ''' beforehand or Add throws on the duplicate key.
    ''' </summary>
    Private _mapAuditMaskNumberAndEquivalentSettings As New Dictionary(Of Integer, String)
    Public Property settingsTable() As DataTable
        Get
            Return _settingsTable
        End Get
        Set(ByVal value As DataTable)
            _settingsTable = value
        End Set
    End Property
    ''' <summary>
    ''' New Settings texts in entry order, so the Old Settings of entry i is element i-1. It is
    ''' cleared after each full pass of GetSettingsInfo.
    ''' </summary>
    Dim _settings As New List(Of String)
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "Site"
        _SqlCon = New SqlClient.SqlConnection(_manager.ConnectionString)
        _dtAudit = New DataTable
        ' Fill gives _dtAudit the columns that NewRow needs, such as Web_URL, Occurred and
        ' Old_Settings. The command builder supplies the INSERT that Update runs for added rows.
        _adpt = New SqlDataAdapter("Select * from ReportAuditSettingsChanges", _manager.ConnectionString)
        Dim sqlcb As New SqlClient.SqlCommandBuilder(_adpt)
        _adpt.InsertCommand = sqlcb.GetInsertCommand
        _adpt.Fill(_dtAudit)
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
            Dim auditEvent As SPAuditEventType = SPAuditEventType.AuditMaskChange
            MyBase.EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub
    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim auditq As SPAuditQuery = Nothing
        Try
            ' When the job is cancelled, Nothing is returned instead of a query.
            If _manager.IsCancelRequested(_manager.JobID) Then Return auditq
            Dim st_date As Date
            Dim end_date As Date
            ' The two dates come back through the arguments and bound the returned query.
            objCommonFunctions.FindStartAndEndDate(_manager, st_date, end_date)
            auditq = New SPAuditQuery(web.Site)
            If Not auditq Is Nothing Then
                auditq.AddEventRestriction(auditEvent)
                auditq.SetRangeStart(st_date)
                auditq.SetRangeEnd(end_date)
            End If
            auditObj = web.Audit
            ' This second query is restricted only to AuditMaskChange and has no date range, so
            ' the lookup covers every mask change in the web's audit log. The first change inside
            ' the range can therefore take its Old Settings from an earlier change outside it.
            auditQueryObj = New SPAuditQuery(web.Site)
            ' Columns are added by name only, so all three are String and Occurred is stored as
            ' text. Each call rebuilds the table for the current web.
            _settingsTable = New DataTable
            _settingsTable.Columns.Add("Occurred")
            _settingsTable.Columns.Add("Old Settings")
            _settingsTable.Columns.Add("New Settings")
            If Not auditObj Is Nothing Then
                auditQueryObj.AddEventRestriction(SPAuditEventType.AuditMaskChange)
                auditEntryCollection = auditObj.GetEntries(auditQueryObj)
                _settingsTable = GetSettingsInfo(web, auditEntryCollection, _settingsTable)
                settingsTable = _settingsTable
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return auditq
    End Function
    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            ' Returning Nothing from a Boolean function yields False.
            If _manager.IsCancelRequested(_manager.JobID) Then Return Nothing
            Dim siteUsers As SPUserCollection = web.SiteUsers
            Dim performedBy As String
            Dim drAudit As DataRow = _dtAudit.NewRow
            Dim docXml As New XmlDocument()
            drAudit("Web_URL") = web.Url
            drAudit("Web_Title") = web.Title
            drAudit("JobID") = _manager.JobID
            ' Uses the same local-time conversion as GetSettingsInfo, so the text form of this
            ' value can match the lookup's Occurred column.
            drAudit("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            performedBy = CommonFunctions.GetUserByID(siteUsers, auditEntry.UserId)
            drAudit("Performed_By") = performedBy
            drAudit("Performed_By_ID") = auditEntry.UserId
            ' Wrapping EventData in an <xml> root lets LoadXml accept it even when it holds
            ' several top-level elements.
            docXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")
            If Not docXml Is Nothing Then
                If auditEntry.Event = SPAuditEventType.AuditMaskChange Then
                    _AuditMaskNumberList.Clear()
                    _mapAuditMaskNumberAndEquivalentSettings.Clear()
                    If Not _settingsTable Is Nothing Then
                        ' Matches on the text form of the local time, so two changes with the same
                        ' Occurred text both get the first matching row. An entry with no match
                        ' keeps Old_Settings and New_Settings unset.
                        Dim selRows() As DataRow = _settingsTable.Select("Occurred='" & drAudit("Occurred") & "'")
                        If Not selRows Is Nothing And selRows.Length > 0 Then
                            Dim selRow As DataRow = selRows(0)
                            drAudit("New_Settings") = selRow("New Settings")
                            drAudit("Old_Settings") = selRow("Old Settings")
                        End If
                    End If
                End If
            End If
            ' Adding, updating and clearing for each entry inserts exactly one row per call.
            ' Rows.Clear is in Finally, so a failed insert does not leave its row to be sent again
            ' with the next entry.
            _dtAudit.Rows.Add(drAudit)
            Try
                _adpt.Update(_dtAudit)
            Finally
                _dtAudit.Rows.Clear()
            End Try
            Return True
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds one settings row per entry in the order of logCol. Example: masks 16 then 4 give a
    ''' first row with Old "" and New "Editing items", then a row whose Old is "Editing items" and
    ''' whose New is the quoted viewing description.
    ''' </summary>
    Private Function GetSettingsInfo(ByVal s As SPWeb, ByVal logCol As SPAuditEntryCollection, ByRef table As DataTable) As DataTable
        Dim i As Integer = 0
        Try
            Dim siteUsers As SPUserCollection = s.SiteUsers
            Dim auditEntry As SPAuditEntry
            If Not s Is Nothing Then
                For Each auditEntry In logCol
                    If _manager.IsCancelRequested(_manager.JobID) Then Return table
                    Dim drAudit As DataRow = table.NewRow
                    Dim performedBy As String
                    drAudit("Occurred") = s.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                    performedBy = CommonFunctions.GetUserByID(siteUsers, auditEntry.UserId)
                    Dim docXml As New XmlDocument()
                    docXml.LoadXml("<xml>" & auditEntry.EventData & "</xml>")
                    If Not docXml Is Nothing Then
                        If auditEntry.Event = SPAuditEventType.AuditMaskChange Then
                            ' ChildNodes(0) is the wrapping <xml> root, and its NewAuditMask child
                            ' holds the new mask as decimal text. Integer.Parse throws on anything
                            ' else, which ends the loop in the Catch with the rows built so far.
                            Dim CurrentNumber As Integer = Integer.Parse(docXml.ChildNodes(0)("NewAuditMask").InnerText)
                            ' Both are cleared because AuditMaskNumberEquivalentSettings adds all
                            ' eight keys again on every call.
                            _AuditMaskNumberList.Clear()
                            _mapAuditMaskNumberAndEquivalentSettings.Clear()
                            drAudit("New Settings") = AuditMaskNumberEquivalentSettings(CurrentNumber)
                            _settings.Add(drAudit("New Settings"))
                        End If
                    End If
                    ' The first entry has no predecessor, so its Old Settings is empty; each later
                    ' entry takes the previous entry's New Settings.
                    If i = 0 Then
                        drAudit("Old Settings") = ""
                    Else
                        drAudit("Old Settings") = _settings.ElementAt(i - 1)
                    End If
                    table.Rows.Add(drAudit)
                    If Not drAudit Is Nothing Then
                        drAudit = Nothing
                    End If
                    i = i + 1
                Next
                ' Reset so the next web's pass starts its Old Settings chain fresh.
                _settings.Clear()
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "GetSettingsInfo()", s.Url, ex.Message)
        End Try
        Return table
    End Function
    ''' <summary>
    ''' Turns an audit mask into a comma-separated list of quoted descriptions. Zero and 15295 (the
    ''' sum of all eight constants) have fixed texts, and an exact key gives its single description.
    ''' Any other value is split into keys by repeatedly taking the largest key below the remaining
    ''' value. Input 19: the keys below it are 3, 4 and 16; 16 is taken, the remainder 3 is a key,
    ''' and the output is "Checking out or checking in item", "Editing items" in map order.
    ''' </summary>
    Private Function AuditMaskNumberEquivalentSettings(ByVal inputNumber As Integer) As String
        Dim result As String = ""
        Const UpdateOrDownload As Integer = 3
        Const ViewUpdateOrDownload As Integer = 4
        Const EditItems As Integer = 16
        Const ManageListsOrWeb As Integer = 160
        Const EditUsersAndPermissions As Integer = 256
        Const DeleteOrUndelete As Integer = 520
        Const MoveOrCopyItemsor As Integer = 6144
        Const ViewAuditing As Integer = 8192
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return result
            ' Add throws on an existing key, so callers clear the map before each call.
            _mapAuditMaskNumberAndEquivalentSettings.Add(UpdateOrDownload, "Checking out or checking in item")
            _mapAuditMaskNumberAndEquivalentSettings.Add(ViewUpdateOrDownload, "Opening or downloading documents, viewing items in lists, or viewing item properties")
            _mapAuditMaskNumberAndEquivalentSettings.Add(EditItems, "Editing items")
            _mapAuditMaskNumberAndEquivalentSettings.Add(ManageListsOrWeb, "Editing content types and columns")
            _mapAuditMaskNumberAndEquivalentSettings.Add(EditUsersAndPermissions, "Editing users and permissions")
            _mapAuditMaskNumberAndEquivalentSettings.Add(DeleteOrUndelete, "Deleting or restoring items")
            _mapAuditMaskNumberAndEquivalentSettings.Add(MoveOrCopyItemsor, "Moving or copying items to another location in the site")
            _mapAuditMaskNumberAndEquivalentSettings.Add(ViewAuditing, "Searching site content")
            If inputNumber = 0 Then
                result = String.Format("""{0}""", "No events are audited")
            ElseIf inputNumber = 15295 Then
                result = String.Format("""{0}""", "All events are audited")
            ElseIf _mapAuditMaskNumberAndEquivalentSettings.ContainsKey(inputNumber) Then
                result = String.Format("""{0}""", _mapAuditMaskNumberAndEquivalentSettings(inputNumber))
            Else
                Dim keysBelow As New List(Of Integer)
                For Each Key_Value_Pair As KeyValuePair(Of Integer, String) In _mapAuditMaskNumberAndEquivalentSettings
                    If inputNumber > Key_Value_Pair.Key Then
                        keysBelow.Add(Key_Value_Pair.Key)
                    End If
                Next
                ' Inputs 1, 2 and negative values have no key below them and give an empty string.
                If keysBelow.Count = 0 Then
                    Return result
                End If
                ' The last key collected is treated as the largest below the input, which relies
                ' on the keys being enumerated in their ascending Add order.
                _AuditMaskNumberList.Add(keysBelow.ElementAt(keysBelow.Count - 1))
                Dim res As Integer = inputNumber - keysBelow.ElementAt(keysBelow.Count - 1)
                If IsValidNumberEntry(res) Then
                    _AuditMaskNumberList.Add(res)
                Else
                    ValidateNumber(res, _mapAuditMaskNumberAndEquivalentSettings, _AuditMaskNumberList)
                End If
                ' Output follows map order, not the order in which the keys were split off.
                For Each Key_Value_Pair As KeyValuePair(Of Integer, String) In _mapAuditMaskNumberAndEquivalentSettings
                    If _manager.IsCancelRequested(_manager.JobID) Then Return result
                    For Each i As Integer In _AuditMaskNumberList
                        If i = Key_Value_Pair.Key Then
                            result = String.Format("{0}""{1}"", ", result, Key_Value_Pair.Value)
                        End If
                    Next
                Next
            End If
            ' Strips the trailing ", " left by the format string; a single-key result has no comma
            ' to strip.
            result = result.TrimStart(",")
            result = result.TrimEnd(" ")
            result = result.TrimEnd(",")
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "AuditMaskNumberEquivalentSettings()", ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Recursive step of the split. It adds the largest key below resNumber that is not yet listed,
    ''' subtracts the largest key below resNumber, and recurses until the remainder is a key. Trace
    ''' for 23: 16 is added and 7 recurses; then 4 is added and the remainder 3 is added. With no
    ''' key below resNumber, ElementAt(-1) throws, the Catch logs it, and the list keeps what was
    ''' already added. The parameters shadow the fields of the same names.
    ''' </summary>
    Private Function ValidateNumber(ByVal resNumber As Integer, ByVal _mapAuditMaskNumberAndEquivalentSettings As Dictionary(Of Integer, String), ByRef _AuditMaskNumberList As List(Of Integer)) As List(Of Integer)
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return _AuditMaskNumberList
            Dim keysBelow As New List(Of Integer)
            For Each Key_Value_Pair As KeyValuePair(Of Integer, String) In _mapAuditMaskNumberAndEquivalentSettings
                If resNumber > Key_Value_Pair.Key Then
                    keysBelow.Add(Key_Value_Pair.Key)
                End If
            Next
            For __i As Integer = 1 To keysBelow.Count
                If Not _AuditMaskNumberList.Contains(keysBelow.ElementAt(keysBelow.Count - __i)) Then
                    _AuditMaskNumberList.Add(keysBelow.ElementAt(keysBelow.Count - __i))
                    Exit For
                End If
            Next
            keysBelow.Sort()
            Dim res As Integer = resNumber - keysBelow.ElementAt(keysBelow.Count - 1)
            If IsValidNumberEntry(res) Then
                _AuditMaskNumberList.Add(res)
            Else
                ValidateNumber(res, _mapAuditMaskNumberAndEquivalentSettings, _AuditMaskNumberList)
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsChangesDataCollector", "ValidateNumber()", ex.Message)
        End Try
        Return _AuditMaskNumberList
    End Function
    ''' <summary>
    ''' Falls through to the default False when res is not a key.
    ''' </summary>
    Private Function IsValidNumberEntry(ByVal res As Integer) As Boolean
        If _mapAuditMaskNumberAndEquivalentSettings.ContainsKey(res) Then
            Return True
        End If
    End Function
End Class
