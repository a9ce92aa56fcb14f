' Lists the .dwp and .webpart files in the Web Part gallery of the site collection containing a
' given web, and writes one row per file to ReportConfigWebParts. The constructor prepares a
' DataTable and an insert-only adapter. CollectReportData calls GetWebPartsInformation, which
' builds each row, using GetLocalizedString for titles, and inserts it immediately. The cancel
' flag is checked before starting and before each gallery item, and exceptions are logged rather
' than rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.WebControls
Imports System.Drawing
Imports System.Collections.Generic
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Navigation


Public Class WebPartsDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Private dt As New DataTable
    Private da As New SqlClient.SqlDataAdapter
    Private con As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        con = New SqlClient.SqlConnection(_reportManager.ConnectionString)
        con.Open()
        dt = New DataTable()
        ' Filling gives dt the table schema. Rows loaded here are Unchanged, so later Update calls
        ' insert only the rows added afterwards.
        da = New SqlClient.SqlDataAdapter("Select * from ReportConfigWebParts", _reportManager.ConnectionString)
        Dim commandBuilder As New SqlClient.SqlCommandBuilder(da)
        da.InsertCommand = commandBuilder.GetInsertCommand
        da.Fill(dt)
        con.Close()

    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            GetWebPartsInformation(web)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPartsDataCollector", "CollectReportData()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' An omitted LCID becomes 0. Because s is set to val before the lookup, a failing lookup still
    ''' returns the original text, and a null or empty val returns an empty string.
    ''' </summary>
    Private Function GetLocalizedString(ByVal val As String, Optional ByVal LCID As UInteger = Nothing) As String
        Dim s As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(val) Then
                s = val
                s = SPUtility.GetLocalizedString(val, val, LCID)
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPartsDataCollector", "GetLocalizedString()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

        Return s
    End Function


    Private Sub GetWebPartsInformation(ByVal web As SPWeb)
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            If web IsNot Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
                Dim lcid As Integer = web.UICulture.LCID
                Dim webPartGalleryItemCol As SPListItemCollection
                ' The gallery belongs to the site collection, so a separate SPSite is opened from
                ' the web's URL. Using disposes it on every exit, including the cancel Return
                ' inside the loop.
                Using site As SPSite = New SPSite(web.Url.ToString())
                    webPartGalleryItemCol = site.GetCatalog(SPListTemplateType.WebPartCatalog).Items
                    For Each listItem As SPListItem In webPartGalleryItemCol

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If

                        ' EndsWith here is case-sensitive, so a file named ".DWP" is not listed.
                        If listItem.File.Name.EndsWith(".dwp") Or listItem.File.Name.EndsWith(".webpart") Then

                            Dim dr As DataRow = dt.NewRow
                            dr.Item("Web_Url") = web.Url
                            dr.Item("Web_Title") = web.Title
                            dr.Item("Parent_Folder") = listItem.File.ParentFolder.ToString()
                            dr.Item("Web_Part_Title") = GetLocalizedString(listItem.File.Title, lcid)
                            dr.Item("Web_Part_Name") = listItem.File.Name
                            ' Person fields read as "id;#name", so the text after the first '#' is
                            ' kept. For "12;#Author", '#' is at position 4, and Mid from 5 gives
                            ' "Author". Without a '#', InStr gives 0 and the whole string is kept.
                            dr.Item("Author") = Mid(listItem.Item("Created By").ToString(), InStr(listItem.Item("Created By").ToString(), "#") + 1)
                            ' File times are UTC, so they are converted to the web's regional time
                            ' zone before being stored.
                            dr.Item("Created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(listItem.File.TimeCreated)
                            dr.Item("Last_Modified_By") = Mid(listItem.Item("Modified By").ToString(), InStr(listItem.Item("Modified By").ToString(), "#") + 1)
                            dr.Item("Last_Modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(listItem.File.TimeLastModified)
                            ' Size is in kilobytes, rounded to two places. For example, 2560 bytes
                            ' / 1024 = 2.5, formatted as "2.50", and stored as 2.5.
                            dr.Item("Size") = CDbl(Format(Math.Round(((listItem.File.Length) / 1024), 2), "#.00"))
                            dr.Item("JobID") = _reportManager.JobID
                            dt.Rows.Add(dr)
                            dr = Nothing

                            ' Saving each row immediately and clearing afterwards keeps dt to one
                            ' pending row. Rows already inserted remain if a later item fails.
                            Try
                                da.Update(dt)
                            Finally
                                dt.Rows.Clear()
                            End Try

                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
            ' Any exception ends processing of the remaining gallery items for this web, and the
            ' method returns after logging.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPartsDataCollector", "WriteSiteWebPartsInfoIntoDB()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

End Class
