' Builds an inactive-users report: for each web in scope it collects the user names found in the
' job's usage-hit rows under that web's path, then writes one ReportInactiveUsers row for each
' user of the web who is not in that set. CollectReportData chooses the webs from the report
' manager's Scope value: the ReportListOfURL table, the URL list given to the constructor, or just
' the web passed in. It hands each web to GetSiteUsersFromIISLog, which fills the shared
' UsersVisitedSiteList, calls GetUserDetailsNotVisitedSite, and clears the list before the next
' web. Rows are inserted one at a time through a DataTable and SqlDataAdapter that the constructor
' prepares. Every method polls IsCancelRequested and returns as soon as the job is cancelled, and
' exceptions outside the constructor are caught and written to both the error log and the job's
' report log instead of being thrown.
Imports System
Imports System.collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Runtime.InteropServices

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.Win32
Imports Microsoft.Office.Server.Search
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Windows.Management
Imports Pelvera.DockitSPMgrService.Logging
Imports System.Data.SqlClient

Imports Microsoft.SharePoint.Taxonomy

''' <summary>
''' The instance fields carry per-web state between calls (visited users, progress position, insert
''' buffer), so calls on one instance must not overlap.
''' </summary>
Public Class InactiveUsersDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies the connection string, job ID, scope, cancel polling, progress reporting and the
    ''' job log used by every method.
    ''' </summary>
    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Despite its name this is a DataTable. The constructor fills it from ReportInactiveUsers so
    ''' it carries that table's columns, and WriteInactiveUserDetails uses it as a one-row insert
    ''' buffer.
    ''' </summary>
    Dim ds As New DataTable
    ''' <summary>
    ''' Only inserts go through this adapter, using the InsertCommand generated in the constructor.
    ''' </summary>
    Dim sda As New SqlDataAdapter
    Dim con As SqlConnection
    ''' <summary>
    ''' Web URLs walked when Scope is 2; the constructor replaces this with its list argument.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Login names seen in usage rows for the web being processed, held without the claims prefix
    ''' and kept unique ignoring case; GetSiteUsersFromIISLog fills and clears it for each web.
    ''' </summary>
    Dim UsersVisitedSiteList As New List(Of String)
    ''' <summary>
    ''' 1-based position of the current web in progress updates; reset at the start of each
    ''' CollectReportData call.
    ''' </summary>
    Dim siteCount As Integer = 0

    ''' <summary>
    ''' Prepares the insert buffer. The Select * fill gives ds the ReportInactiveUsers columns, and
    ''' SqlCommandBuilder derives an INSERT from the same select. Nothing here is caught, so a
    ''' failure such as a missing table propagates to whoever creates the collector.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))
        Me._reportManager = manager
        Me._reportManager.Category = "Site"
        con = New SqlConnection(Me._reportManager.ConnectionString)
        ds = New DataTable()
        sda = New SqlDataAdapter("Select * from ReportInactiveUsers", Me._reportManager.ConnectionString)
        Dim cmd As SqlCommandBuilder = New SqlCommandBuilder(sda)
        sda.InsertCommand = cmd.GetInsertCommand()
        sda.Fill(ds)
        Me.ListOfUrlToCalculateData = list
    End Sub

    ''' <summary>
    ''' Picks the webs to scan from _reportManager.Scope and runs GetSiteUsersFromIISLog on each,
    ''' reporting progress as it goes; any Scope other than 1, 2 or 3 does nothing. The list,
    ''' listItem and webApplication parameters are not read.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            siteCount = 0
            ' Scope 3 walks the distinct rows of ReportListOfURL, but only when the job's
            ' stale-sites table has rows.
            If Me._reportManager.Scope = 3 Then
                Try
                    Dim siteListCount As Integer = 0

                    Using SqlConnection As SqlConnection = New SqlConnection(_reportManager.ConnectionString)
                        SqlConnection.Open()

                        ' The table name is per job: JobID 42 reads ReportStaleSitesURLTable42.
                        Using cmd As SqlCommand = New SqlCommand("select count([URL]) from ReportStaleSitesURLTable" & _reportManager.JobID & "", SqlConnection)
                            siteListCount = cmd.ExecuteScalar
                        End Using

                        If Me._reportManager.IsCancelRequested(Me._reportManager.JobID) Then
                            Return
                        End If
                        ' With no rows in that table, no web is processed and the cleanup delete
                        ' below is skipped as well.
                        If siteListCount > 0 Then

                            ' Counts the same distinct (URL, id, AbsoluteUrl) rows that the reader
                            ' below returns, so the progress total matches the number of
                            ' iterations.
                            Using cmd As SqlCommand = New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", SqlConnection)
                                _reportManager.TotalSiteCount = cmd.ExecuteScalar
                            End Using

                            ' Rows arrive highest ID first. The reader stays open on this
                            ' connection while each web is processed, and GetSiteUsersFromIISLog
                            ' runs its queries on a connection of its own, so they do not collide
                            ' with it.
                            Using cmd As SqlCommand = New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by ID desc", SqlConnection)
                                Using reader As SqlDataReader = cmd.ExecuteReader()
                                    While reader.Read()
                                        If Me._reportManager.IsCancelRequested(Me._reportManager.JobID) Then
                                            Return
                                        End If
                                        Dim siteURL As String = String.Empty
                                        siteCount += 1
                                        ' A failure on one web is logged and the loop moves on to
                                        ' the next row.
                                        Try
                                            ' Index 2 is AbsoluteUrl in the select list; the
                                            ' SPSite constructor is given this absolute form.
                                            siteURL = reader.GetString(2)

                                            Using SPSite As SPSite = New SPSite(siteURL)
                                                If Me._reportManager.IsCancelRequested(Me._reportManager.JobID) Then
                                                    Return
                                                End If
                                                Using SPWeb As SPWeb = SPSite.OpenWeb()
                                                    _reportManager.ProcessUpdater(SPWeb.Title, "", "", _reportManager.TotalSiteCount, siteCount, 0, 0, _reportManager.JobID)
                                                    ' The server-relative URL is used to match usage
                                                    ' rows, and the full URL lets the callee reopen the
                                                    ' web.
                                                    GetSiteUsersFromIISLog(SPWeb.ServerRelativeUrl, SPWeb.Url)

                                                End Using
                                            End Using
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "CollectReportData()", "Processing Inactive Users detail for All Webs", siteURL, ex.Message)
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                        End Try
                                    End While
                                End Using
                            End Using
                            ' Reached only after the reader is exhausted; any cancel return above
                            ' skips it. Removes the job's stale-site rows whose URL starts with
                            ' the root folder URL of the passed web, treating Nothing as an empty
                            ' prefix.
                            Using cmd As SqlCommand = New SqlCommand("delete from ReportStaleSitesURLTable" & _reportManager.JobID & " where [URL] like @url + '%'", SqlConnection)
                                cmd.Parameters.AddWithValue("@url", If(web.RootFolder.Url, String.Empty))
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        SqlConnection.Close()
                    End Using


                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "CollectReportData()", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                End Try
            ElseIf Me._reportManager.Scope = 2 Then
                Try

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If

                    'ReverseLogList
                    ListOfUrlToCalculateData.Reverse()
                    ' Reverse above works in place on the shared list, so each call flips the
                    ' order: a second call on the same instance walks the URLs in their original
                    ' order.
                    For Each link In ListOfUrlToCalculateData
                        Try
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Return
                            End If
                            ' Incremented before the site is opened, so a web that fails to open
                            ' still moves the progress position forward.
                            siteCount += 1
                            Using SPSite As SPSite = New SPSite(link)
                                Using SPWeb As SPWeb = SPSite.OpenWeb()
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    ' The progress total for this scope is the number of URLs in
                                    ' the list.
                                    _reportManager.ProcessUpdater(SPWeb.Title, "", "", ListOfUrlToCalculateData.Count, siteCount, 0, 0, _reportManager.JobID)
                                    GetSiteUsersFromIISLog(SPWeb.ServerRelativeUrl, SPWeb.Url)
                                End Using
                            End Using

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "CollectReportData", "Scope 2 loop", link, ex.Message)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "CollectReportData", "Scope 2", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                End Try
            ElseIf Me._reportManager.Scope = 1 Then
                ' Scope 1 processes only the web passed in, reported as 1 of 1.
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    Return
                End If
                _reportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, _reportManager.JobID)
                GetSiteUsersFromIISLog(web.ServerRelativeUrl, web.Url)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "CollectReportData()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the visited-user set for one web from the job's rows in ReportUsageHitsTables, then
    ''' hands off to GetUserDetailsNotVisitedSite. The match is a LIKE prefix on siteUrl, so
    ''' "/sites/hr" also takes rows for "/sites/hr/docs" and "/sites/hrteam". When no rows match,
    ''' every user of the web is reported.
    ''' </summary>
    Private Sub GetSiteUsersFromIISLog(ByVal siteUrl As String, ByVal SPWebURL As String)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            Dim totalUser As Integer = 0

            Using SqlConnection As SqlConnection = New SqlConnection(_reportManager.ConnectionString)
                SqlConnection.Open()

                Using cmd As SqlCommand = New SqlCommand
                    cmd.Connection = SqlConnection

                    ' The count only chooses between the two branches below. JobID is concatenated
                    ' into the text, while the URL goes in as a parameter.
                    cmd.CommandText = "select count([URL]) from [ReportUsageHitsTables] where jobId = " & _reportManager.JobID & " and URL like @url + '%'"
                    cmd.Parameters.AddWithValue("@url", If(siteUrl, String.Empty))

                    totalUser = cmd.ExecuteScalar()

                End Using
                If totalUser > 0 Then

                    Using cmd As SqlCommand = New SqlCommand("select UserName from [ReportUsageHitsTables] where jobId = " & _reportManager.JobID & " and URL like @url + '%'", SqlConnection)
                        cmd.Parameters.AddWithValue("@url", If(siteUrl, String.Empty))
                        Using reader As SqlDataReader = cmd.ExecuteReader()
                            ' The cancel checks inside this loop return before the Clear further
                            ' down, so a cancelled run can leave names in the list.
                            While reader.Read
                                Try
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    ' A NULL UserName makes GetString throw; the per-row catch
                                    ' logs it and reading continues with the next row.
                                    Dim userNames As String = reader.GetString(0)

                                    If userNames.Contains("|") Then
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        Dim TempUser() As String = Split(userNames, "|")
                                        ' The case-insensitive check keeps one entry per user,
                                        ' however many hits that user has.
                                        If Not UsersVisitedSiteList.Contains(TempUser(1), StringComparer.InvariantCultureIgnoreCase) Then
                                            UsersVisitedSiteList.Add(TempUser(1))
                                        End If
                                    Else
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        If Not UsersVisitedSiteList.Contains(userNames, StringComparer.InvariantCultureIgnoreCase) Then
                                            UsersVisitedSiteList.Add(userNames)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "GetSiteUsersFromIISLog()", ex.Message)
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                End Try
                            End While
                        End Using
                    End Using

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If
                    Try
                        ' Reopens the web from its full URL for the user scan.
                        Dim webobject As SPWeb = New SPSite(SPWebURL).OpenWeb()
                        GetUserDetailsNotVisitedSite(webobject)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "GetSiteUsersFromIISLog()", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                    ' The list is instance state, so clearing it stops this web's visitors from
                    ' counting as visitors of the next web.
                    UsersVisitedSiteList.Clear()


                Else

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If
                    Try
                        Dim webobject As SPWeb = New SPSite(SPWebURL).OpenWeb()
                        ' The visited list is empty here, so the callee takes its branch that
                        ' reports every user of the web.
                        GetUserDetailsNotVisitedSite(webobject)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "GetSiteUsersFromIISLog()", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                End If
                SqlConnection.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "GetSiteUsersFromIISLog()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one ReportInactiveUsers row for a user, tagged with a group name when one is given,
    ''' straight through the adapter.
    ''' </summary>
    Private Sub WriteInactiveUserDetails(ByVal web As SPWeb, ByVal user As SPUser, Optional ByVal Groups As SPGroup = Nothing)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            Dim tempUsername As String = String.Empty
            ' Same stripping as the visited list: keeps the segment after the first "|".
            If user.LoginName.Contains("|") Then
                tempUsername = (Split(user.LoginName, "|"))(1)
            Else
                tempUsername = user.LoginName
            End If
            Dim row As DataRow
            row = ds.NewRow
            ' Indexes 1 to 5 follow the column order of ReportInactiveUsers as read in the
            ' constructor. Reordering that table's columns shifts every value written here.
            row.Item(1) = web.Url
            row.Item(2) = web.Title
            row.Item(3) = user.Name
            row.Item(4) = tempUsername
            ' JobID is addressed by column name, unlike the positional columns.
            row.Item("JobID") = _reportManager.JobID

            If Groups IsNot Nothing Then
                row.Item(5) = Groups.Name
            Else
                ' Users without a group get an empty string, not NULL, in the group column.
                row.Item(5) = ""
            End If
            ds.Rows.Add(row)
            ' Update sends only Added rows, so this issues one INSERT for the new row. Rows loaded
            ' by the constructor's fill are Unchanged and send nothing.
            sda.Update(ds)
            ' Clearing keeps the buffer at one row per call and drops any rows the constructor's
            ' fill loaded.
            ds.Rows.Clear()

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
        Catch ex As Exception
            ' After a failed Update the row would stay Added and be sent again with the next
            ' write; clearing here drops it.
            ds.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteInactiveUserDetails()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reports each user in web.AllUsers whose stripped login is not in UsersVisitedSiteList; when
    ''' the list is empty, every user is reported. A user is written once per group they belong to,
    ''' so a user in three groups gives three rows, and a user with no group gives one row with an
    ''' empty group.
    ''' </summary>
    Private Sub GetUserDetailsNotVisitedSite(ByVal web As SPWeb)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            Dim userCollection As SPUserCollection = web.AllUsers
            Dim grCollection As SPGroupCollection = web.Groups
            Dim tempUsername As String = String.Empty
            If UsersVisitedSiteList.Count <> 0 Then
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    Return
                End If

                ' Each user has its own try block, so a failure on one user is logged and the
                ' others are still processed.
                For Each user As SPUser In userCollection
                    Try
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        If user.LoginName.Contains("|") Then
                            tempUsername = (Split(user.LoginName, "|"))(1)
                        Else
                            tempUsername = user.LoginName
                        End If

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        ' The comparison ignores case, matching how the visited list was built.
                        If Not UsersVisitedSiteList.Contains(tempUsername, StringComparer.InvariantCultureIgnoreCase) Then
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Return
                            End If
                            If user.Groups.Count > 0 Then
                                ' A failure for one group is logged and the user's remaining
                                ' groups are still written.
                                For Each group As SPGroup In user.Groups
                                    Try
                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        WriteInactiveUserDetails(web, user, group)
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteUserSiteNotVisitedIntoDB()", "Error retrieving group details", ex.Message)
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                    End Try
                                Next
                            Else
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                    Return
                                End If
                                WriteInactiveUserDetails(web, user)
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteUserSiteNotVisitedIntoDB()", web.Url, ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                Next
            Else
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    Return
                End If

                ' No usage rows matched this web, so no user counts as a visitor and each one is
                ' written.
                For Each user As SPUser In userCollection
                    Try
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If

                        If user.Groups.Count > 0 Then
                            For Each group As SPGroup In user.Groups
                                Try
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    WriteInactiveUserDetails(web, user, group)
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteUserSiteNotVisitedIntoDB()", "failed to retrieve group details", ex.Message)
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                End Try
                            Next

                        Else

                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Return
                            End If
                            WriteInactiveUserDetails(web, user)

                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteUserSiteNotVisitedIntoDB()", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InactiveUsersDataCollector", "WriteUserSiteNotVisitedIntoDB()", "Retrieving Site Usage Details Failed", ex.Message, web.Url)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
