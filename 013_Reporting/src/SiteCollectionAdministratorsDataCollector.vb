' Collects the owner, the secondary contact and other users flagged as site admins for each site
' collection of a web application, and writes one row per person into the
' ReportSiteCollectionAdministrators table. The constructor prepares a data table and adapter that
' every later write shares. CollectReportData walks the site collections and calls
' WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB for each one. That method fills four
' parallel arrays through GetSiteCollectionAdminUsers and inserts one row per array entry. The
' report manager's cancel flag is checked before each site and inside both helpers, and exceptions
' are logged rather than rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.Administration

Public Class SiteCollectionAdministratorsDataCollector
    Implements ICollectReport
    Dim rptManager As IReportManager
    Dim rptDataTable As New DataTable
    Dim rptDataAdapter As New SqlClient.SqlDataAdapter

    Dim sqlconnection As SqlClient.SqlConnection

    Dim objCommonFunctions As New CommonFunctions

    Public Sub New(ByVal manager As IReportManager)
        rptManager = manager
        rptManager.Category = "Web Application"

        sqlconnection = New SqlClient.SqlConnection(rptManager.ConnectionString)
        rptDataTable = New DataTable
        ' Fill loads the table's columns, which NewRow later needs, and also its existing rows.
        ' Those rows are Unchanged, so Update sends only newly added rows, and the first
        ' Rows.Clear after a write drops them.
        rptDataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportSiteCollectionAdministrators", rptManager.ConnectionString)
        Dim sqlBuilder As New SqlClient.SqlCommandBuilder(rptDataAdapter)
        ' The command builder derives the INSERT from the select's columns. Only an insert command
        ' is set because rows are only ever added.
        rptDataAdapter.InsertCommand = sqlBuilder.GetInsertCommand()
        rptDataAdapter.Fill(rptDataTable)
    End Sub
    ''' <summary>
    ''' Needs webApplication. The list and listItem arguments are not read, and web is overwritten
    ''' with each site's root web so the error log can name the last site reached. An exception
    ''' stops the remaining sites.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            'Web Application Info
            Dim siteCollections As SPSiteCollection = webApplication.Sites
            ' Declared as Object, so OpenWeb and Dispose are late-bound calls on each SPSite.
            Dim site As Object

            For Each site In siteCollections
                ' Cancellation is checked once per site, and the current site is disposed before
                ' leaving.
                If rptManager.IsCancelRequested(rptManager.JobID) Then
                    site.Dispose()
                    Exit Sub
                End If
                web = site.OpenWeb()
                ' Always True here, so admin lists and created dates are always gathered.
                Dim initializeColumnInporpration As Boolean = True
                Call WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB(webApplication, site, initializeColumnInporpration)
                site.Dispose()
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionAdministratorsDataCollector", "CollectReportData()", web.Url.ToString, ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one database row for each entry of the admin arrays for a single site. The arrays
    ''' start with one blank entry, so when the flag is False a single row with blank admin fields
    ''' is still written.
    ''' </summary>
    Private Sub WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB(ByVal webApplicationbj As SPWebApplication, ByVal site As SPSite, ByVal isInitializeColumnInporpration As Boolean)
        Dim adminType(), adminName(), adminLoginName(), adminEmail() As String
        Try

            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If
            If Not webApplicationbj Is Nothing And Not site Is Nothing Then

                ReDim Preserve adminType(0) : adminType(0) = "" : ReDim Preserve adminName(0) : adminName(0) = "" : ReDim Preserve adminLoginName(0) : adminLoginName(0) = "" : ReDim Preserve adminEmail(0) : adminEmail(0) = ""

                If (isInitializeColumnInporpration) Then
                    GetSiteCollectionAdminUsers(site, adminType, adminName, adminLoginName, adminEmail)
                End If

                ' Example: owner A, no secondary contact, and site admins A, B and C give four
                ' entries (Primary A, Secondary blank, Others B, Others C), so four rows.
                For i As Long = LBound(adminType) To UBound(adminType)
                    Dim row As DataRow = rptDataTable.NewRow
                    ' The central administration application is named from its response URI in the
                    ' zone that matches the manager's URL, not from its Name.
                    If (webApplicationbj.IsAdministrationWebApplication) Then
                        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(rptManager.Url)
                        row("Web_Application") = objCommonFunctions.GetCentralAdminName(webApplicationbj.GetResponseUri(urlZone).ToString())
                    Else
                        row("Web_Application") = webApplicationbj.Name
                    End If
                    row("Site_Collection_URL") = site.Url
                    If (isInitializeColumnInporpration) Then
                        Using createdWeb As SPWeb = site.OpenWeb()
                            row("Created_Date") = createdWeb.Created
                        End Using
                    End If

                    row("Admin_Type") = adminType(i)
                    row("Admin_Name") = adminName(i)
                    row("Admin_Login_Name") = adminLoginName(i)
                    row("Admin_EMail") = adminEmail(i)
                    row("JobID") = rptManager.JobID
                    rptDataTable.Rows.Add(row)
                    ' Each row is inserted at once and the table cleared, so each Update sends one
                    ' row. An exception later in the loop therefore leaves earlier rows already
                    ' stored.
                    rptDataAdapter.Update(rptDataTable)
                    rptDataTable.Rows.Clear()
                    If Not (row Is Nothing) Then
                        row = Nothing
                    End If
                Next
            End If
        Catch ex As Exception
            ' Drops any row that was added but not sent, so a later write through the shared table
            ' does not insert it.
            rptDataTable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionAdministratorsDataCollector", "WriteWebApplicationSiteCollectionAdministratorsInfoIntoDB()", ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Index 0 holds the owner as Primary, and index 1 the secondary contact as Secondary, with
    ''' blank strings when there is none. Then comes one Others entry per site user with IsSiteAdmin
    ''' whose display name matches neither contact. Matching uses display names, not logins, so an
    ''' admin sharing the owner's name is not listed again. On cancel or exception the arrays keep
    ''' what was filled so far, and the caller writes those entries.
    ''' </summary>
    Private Sub GetSiteCollectionAdminUsers(ByRef currentSPSite As SPSite, ByRef adminType() As String, ByRef adminName() As String, ByRef adminLoginName() As String, ByRef adminEmail() As String)
        Dim adminWeb As SPWeb = Nothing
        Dim adminUser As SPUser = Nothing
        Dim siteColAdminCount As Long = 0
        Dim tempAdminType As String = "Others"
        Dim tempAdminName As String = ""
        Dim tempAdminLoginName As String = ""
        Dim tempAdminEmail As String = ""

        Dim primaryContactName As String = ""
        Dim secondaryContactName As String = ""
        Dim primaryContactLoginName As String = ""
        Dim secondaryContactLoginName As String = ""
        Dim primaryContactMail As String = ""
        Dim secondaryContactMail As String = ""
        Try


            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If

            ReDim Preserve adminType(0) : adminType(0) = "Primary"
            ReDim Preserve adminName(0) : adminName(0) = ""

            primaryContactName = currentSPSite.Owner.Name
            adminName(0) = primaryContactName
            ReDim Preserve adminLoginName(0) : adminLoginName(0) = ""
            adminLoginName(0) = currentSPSite.Owner.LoginName
            ReDim Preserve adminEmail(0) : adminEmail(0) = ""
            adminEmail(0) = currentSPSite.Owner.Email

            ReDim Preserve adminType(1) : adminType(1) = "Secondary"
            ReDim Preserve adminName(1) : adminName(1) = ""

            If (Not (currentSPSite.SecondaryContact Is Nothing)) Then
                secondaryContactName = currentSPSite.SecondaryContact.Name
            Else
                secondaryContactName = ""
            End If

            adminName(1) = secondaryContactName
            ReDim Preserve adminLoginName(1) : adminLoginName(1) = ""

            If (Not (currentSPSite.SecondaryContact Is Nothing)) Then
                adminLoginName(1) = currentSPSite.SecondaryContact.LoginName
            Else
                adminLoginName(1) = ""
            End If

            ReDim Preserve adminEmail(1) : adminEmail(1) = ""

            If (Not (currentSPSite.SecondaryContact Is Nothing)) Then
                adminEmail(1) = currentSPSite.SecondaryContact.Email
            Else
                adminEmail(1) = ""
            End If

            ' Always 2 here: the next free index for Others entries.
            siteColAdminCount = UBound(adminType) + 1
            adminWeb = currentSPSite.OpenWeb()
            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If
            If Not adminWeb Is Nothing Then
                For Each adminUser In adminWeb.SiteUsers
                    tempAdminType = "Others"
                    tempAdminName = ""
                    tempAdminLoginName = ""
                    tempAdminEmail = ""
                    If (Not adminUser Is Nothing) Then
                        If (adminUser.IsSiteAdmin) Then

                            tempAdminName = adminUser.Name
                            tempAdminLoginName = adminUser.LoginName
                            tempAdminEmail = adminUser.Email

                            ' Requiring a non-empty contact name keeps a blank name from matching
                            ' a contact.
                            If (primaryContactName <> "") And (tempAdminName = primaryContactName) Then
                                tempAdminType = "Primary"
                            ElseIf secondaryContactName <> "" And (tempAdminName = secondaryContactName) Then
                                tempAdminType = "Secondary"
                            Else
                                tempAdminType = "Others"
                            End If
                            If (tempAdminType = "Others") Then
                                ReDim Preserve adminType(siteColAdminCount) : adminType(siteColAdminCount) = tempAdminType
                                ReDim Preserve adminName(siteColAdminCount) : adminName(siteColAdminCount) = tempAdminName
                                ReDim Preserve adminLoginName(siteColAdminCount) : adminLoginName(siteColAdminCount) = tempAdminLoginName
                                ReDim Preserve adminEmail(siteColAdminCount) : adminEmail(siteColAdminCount) = tempAdminEmail
                                siteColAdminCount = siteColAdminCount + 1
                            End If
                        End If
                    End If
                Next
            End If
            If (Not adminUser Is Nothing) Then
                adminUser = Nothing
            End If
            ' Releases the root web opened for the SiteUsers scan.
            If Not (adminWeb Is Nothing) Then
                adminWeb.Close()
                adminWeb.Dispose()
                adminWeb = Nothing
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionAdministratorsDataCollector", "GetSiteCollectionAdminUsers()", ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub
End Class
