' Walks a SharePoint list or document library and writes its version history into the
' ReportVersionHistory database table: one row per version and per field shown in version history,
' plus rows without field data for library files that have no list item. The constructor must run
' first, because it loads the table's schema and builds the insert command that every later row
' uses. CollectReportData starts at the list's root folder and hands off to a recursive walker,
' which reads each version's field values and passes them through two formatters, first by field
' type and then by internal column name. Each row is inserted as soon as it is built, and the
' report manager's cancel flag is checked inside every loop, so a cancelled job stops with the
' rows inserted so far kept. Errors are caught at each level and written to both the shared error
' log and the job's report log.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports Microsoft.SharePoint

''' <summary>
''' Implements ICollectReport, so the report manager can drive it through CollectReportData. All
''' state lives in the three fields below and is reused across calls.
''' </summary>
Public Class VersionHistoryDataCollector
    Implements ICollectReport

#Region "Variable Declaration"

    ''' <summary>
    ''' Report manager supplied to the constructor. Every method uses it for the job ID, the cancel
    ''' check, the connection string and the job's report log.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' In-memory copy of ReportVersionHistory. After the constructor's Fill it carries the table's
    ''' columns, so NewRow yields rows that have the column names used below.
    ''' </summary>
    Private dtVersionHistory As DataTable = New DataTable
    ''' <summary>
    ''' Adapter whose generated InsertCommand turns each added row into one INSERT. Update sends
    ''' only rows still in the Added state, so rows already inserted and left in the table are not
    ''' sent again.
    ''' </summary>
    Private daVersionHistory As SqlDataAdapter = New SqlDataAdapter

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Needs a manager whose connection string reaches a database with a ReportVersionHistory
    ''' table. There is no Try here, so a failing query or Fill leaves the constructor as an
    ''' exception.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"

        ' The table and adapter made by the field initializers are replaced here, once the
        ' connection string is known.
        dtVersionHistory = New DataTable
        daVersionHistory = New SqlDataAdapter("Select * from ReportVersionHistory", _reportManager.ConnectionString)
        ' The command builder derives the INSERT statement from the columns the SELECT returns, so
        ' columns added to the table are picked up without code changes.
        Dim cb As New SqlCommandBuilder(daVersionHistory)
        daVersionHistory.InsertCommand = cb.GetInsertCommand()
        ' Fill loads every existing row as well as the schema. Those rows are Unchanged, so Update
        ' does not reinsert them, but they stay in memory until a Rows.Clear below.
        daVersionHistory.Fill(dtVersionHistory)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Entry point for one list. Only web and list are used; listItem and webApplication are
    ''' accepted for the interface but not read. The list must be supplied, because its root folder
    ''' is read at once.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' A job that is already cancelled writes nothing.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            Dim rootFolder As SPFolder
            ' Starting at the root folder lets the walker reach every file of a library through
            ' its subfolder recursion. For a non-library list the folder is passed but not used.
            rootFolder = list.RootFolder

            WriteListVersionHistoryReportInfoIntoDB(web, list, rootFolder)
        Catch ex As Exception
            ' The failure goes to both logs, with the web URL and root folder URL to identify
            ' which list failed.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "CollectReportData()", _
                               New String() {web.Url, list.RootFolder.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Utility Methods"

    ''' <summary>
    ''' Recursive worker. For a library it handles the files of one folder and then calls itself for
    ''' each subfolder; for any other list it handles the list's items and ignores the folder. Every
    ''' row is inserted immediately, so a cancel or an error keeps all rows inserted before it.
    ''' </summary>
    Private Sub WriteListVersionHistoryReportInfoIntoDB(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As SPList, ByVal folder As SPFolder)
        Try
            ' Checked again on each recursive call, so a cancel also stops the descent into
            ' further subfolders.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If
            ' IsLibrary picks the branch: the library path reads files and their versions, and the
            ' other path reads list items and their versions.
            Dim utility As CommonFunctions = New CommonFunctions()
            If utility.IsLibrary(list) Then
                ' A missing or nonexistent folder writes nothing and also skips its subfolders,
                ' because the subfolder loop sits inside this check.
                If Not (folder Is Nothing) AndAlso folder.Exists Then
                    Dim file As SPFile
                    ' Holds the item versions of the file being processed. Both the
                    ' current-version search and the matching of earlier file versions below read
                    ' it.
                    Dim listVersionCollection As SPListItemVersionCollection = Nothing
                    Dim itmVersion As SPListItemVersion = Nothing
                    Dim listItem As SPListItem
                    Dim listFieldCollection As SPFieldCollection
                    For Each file In folder.Files

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        ' Reset for each file, so a current version found for an earlier file is
                        ' not reused.
                        itmVersion = Nothing
                        ' Pages whose URL ends in ".aspx" are skipped. EndsWith here is
                        ' case-sensitive, so a URL ending in ".ASPX" is still reported.
                        If Not (file Is Nothing) AndAlso Not (file.Url.EndsWith(".aspx")) Then
                            ' A file with a list item gets per-field rows. A file without one goes
                            ' to the else branch, which writes version rows with no field data.
                            listItem = file.Item
                            If Not (listItem Is Nothing) Then
                                listVersionCollection = listItem.Versions()
                                If Not (listVersionCollection Is Nothing) Then
                                    ' Only the version marked current is wanted here, and the loop
                                    ' stops at the first one found. If none is marked, the
                                    ' current-version field rows are skipped, but the rows for
                                    ' earlier versions below are still written.
                                    For Each currentVersionOfitem As SPListItemVersion In listVersionCollection

                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        If currentVersionOfitem.IsCurrentVersion Then
                                            itmVersion = currentVersionOfitem
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not (itmVersion Is Nothing) Then
                                    listFieldCollection = itmVersion.Fields
                                    If Not (listFieldCollection Is Nothing) Then
                                        ' Writes one row for each field whose definition has
                                        ' ShowInVersionHistory set; other fields produce no row.
                                        For Each listField As SPField In listFieldCollection

                                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                                Return
                                            End If
                                            If Not (listField Is Nothing) AndAlso listField.ShowInVersionHistory Then
                                                Dim dRow As DataRow = dtVersionHistory.NewRow
                                                dRow("item_Url") = file.Url
                                                ' The latest version label is built from the file's
                                                ' major and minor numbers, so 3 and 1 give "3.1".
                                                ' version_Id gets the same text because this row
                                                ' describes the current version.
                                                dRow("latest_Version") = file.MajorVersion & "." & file.MinorVersion
                                                ' A file's version collection holds only its earlier
                                                ' versions, so adding one counts the current version
                                                ' too: a file with two earlier versions reports 3.
                                                dRow("number_Of_Versions") = file.Versions.Count + 1
                                                dRow("JobID") = _reportManager.JobID
                                                dRow("version_Id") = file.MajorVersion & "." & file.MinorVersion
                                                dRow("created_By") = file.Author.LoginName
                                                ' Creation and modification times are treated as UTC
                                                ' and converted to the web's regional time zone, not
                                                ' the server's zone.
                                                dRow("created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated)
                                                dRow("modified_By") = file.ModifiedBy.LoginName
                                                dRow("modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeLastModified)
                                                ' Size in megabytes with three decimals: 1,572,864
                                                ' bytes gives "1.500". The "#" before the point
                                                ' drops a leading zero, so 524,288 bytes gives
                                                ' ".500".
                                                dRow("size") = Format((file.TotalLength / (1024 * 1024)), "#.000")

                                                ' The display title is stored as changed_Field,
                                                ' while the value is read by internal name from the
                                                ' chosen item version.
                                                Dim ColumnName As String = listField.Title
                                                Dim ColumnValue As Object = Nothing
                                                ' A field with no title leaves changed_Field unset
                                                ' and changed_Value blank, because no value is read.
                                                If Not (ColumnName Is Nothing) Then
                                                    dRow("changed_Field") = ColumnName
                                                    ColumnValue = itmVersion(listField.InternalName)
                                                End If

                                                If Not (ColumnValue Is Nothing) Then
                                                    Dim ColumnWiseValue As String = ColumnValue.ToString()

                                                    ' RelatedItems fields of Invalid type are reported
                                                    ' as a count, not as raw text. The value is stripped
                                                    ' of its brackets and split on "}", and the count is
                                                    ' the number of pieces minus one. "[{a},{b}]"
                                                    ' becomes "{a},{b}", which splits into "{a", ",{b"
                                                    ' and an empty piece, giving "2 related items". An
                                                    ' empty "[]" gives one piece and reads "0 related
                                                    ' item", since counts up to 1 take the singular.
                                                    If listField.InternalName = "RelatedItems" AndAlso listField.Type = SPFieldType.Invalid Then
                                                        ' Re-reads the raw value from the version. This
                                                        ' assignment converts the field object to a string.
                                                        ColumnWiseValue = itmVersion(listField.InternalName)
                                                        If ColumnWiseValue.Contains("[") AndAlso ColumnWiseValue.Contains("]") Then

                                                            ColumnWiseValue = ColumnWiseValue.TrimStart("[")
                                                            ColumnWiseValue = ColumnWiseValue.TrimEnd("]")
                                                        End If
                                                        Dim iresult As Integer = 0
                                                        Dim strArr() As String
                                                        strArr = ColumnWiseValue.Split("}")

                                                        If strArr.Count <= 0 Then
                                                            iresult = 0
                                                        Else
                                                            iresult = strArr.Count - 1
                                                        End If
                                                        ColumnWiseValue = IIf(iresult <= 1, iresult.ToString & " related item", iresult.ToString & " related items")

                                                    Else
                                                        ' All other fields pass through both formatters in
                                                        ' order, the type formatter first and then the
                                                        ' column formatter. Here no list item goes to the
                                                        ' type formatter, while the column formatter
                                                        ' receives the file's item.
                                                        ColumnWiseValue = TypeRelatedValuesFormatting(listField.InternalName, ColumnWiseValue, listField.Type, listField)
                                                        ColumnWiseValue = ColumnBasedValueFormatting(listField.InternalName, ColumnWiseValue, listItem)
                                                    End If
                                                    dRow("changed_Value") = ColumnWiseValue
                                                Else
                                                    dRow("changed_Value") = ""
                                                End If
                                                ' Each row is inserted before the next field is
                                                ' read. The Clear afterwards empties the in-memory
                                                ' table, including the rows loaded by the
                                                ' constructor's Fill, without deleting anything in
                                                ' the database.
                                                dtVersionHistory.Rows.Add(dRow)
                                                If dRow IsNot Nothing Then
                                                    dRow = Nothing
                                                End If
                                                daVersionHistory.Update(dtVersionHistory)
                                                dtVersionHistory.Rows.Clear()
                                            End If
                                        Next
                                    End If
                                End If
                                ' Cleared so that the matching loop below starts with no version,
                                ' and each file version searches the item versions afresh.
                                itmVersion = Nothing
                                Dim version As SPFileVersionCollection
                                ' Holds only the earlier versions; the current one was written
                                ' above.
                                version = file.Versions

                                If Not (version Is Nothing) Then
                                    ' Each earlier file version is paired with the item version
                                    ' that has the same label, so file version "2.0" pairs with
                                    ' item version "2.0". A file version with no matching item
                                    ' version writes no rows.
                                    For Each versionOfFile As SPFileVersion In version

                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                            Return
                                        End If
                                        itmVersion = Nothing
                                        If Not (listVersionCollection Is Nothing) Then
                                            For Each versionOfItem As SPListItemVersion In listVersionCollection

                                                If versionOfItem.VersionLabel.ToString = versionOfFile.VersionLabel.ToString Then
                                                    itmVersion = versionOfItem
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        If Not (itmVersion Is Nothing) Then
                                            listFieldCollection = itmVersion.Fields
                                            If Not (listFieldCollection Is Nothing) Then
                                                For Each listField As SPField In listFieldCollection

                                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                                        Return
                                                    End If
                                                    If Not (listField Is Nothing) AndAlso listField.ShowInVersionHistory Then
                                                        Dim dRow As DataRow = dtVersionHistory.NewRow
                                                        dRow("item_Url") = file.Url
                                                        ' latest_Version here comes from the file's source
                                                        ' control version property with its first character
                                                        ' dropped, since Mid starts at position 2.
                                                        ' version_Id takes the same property from the
                                                        ' earlier version.
                                                        dRow("latest_Version") = Mid(file.Properties("vti_sourcecontrolversion"), 2)
                                                        dRow("number_Of_Versions") = file.Versions.Count + 1
                                                        dRow("version_Id") = Mid(versionOfFile.Properties("vti_sourcecontrolversion"), 2)
                                                        dRow("created_By") = file.Author.LoginName
                                                        dRow("created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated)
                                                        ' For an earlier version, the modifier is the user
                                                        ' who created that version and the date is when it
                                                        ' was created, converted to the web's time zone. The
                                                        ' author and creation date still come from the file
                                                        ' itself.
                                                        dRow("modified_By") = versionOfFile.CreatedBy.LoginName
                                                        dRow("modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(versionOfFile.Created)
                                                        dRow("JobID") = _reportManager.JobID
                                                        ' CDbl turns the formatted megabyte text back into a
                                                        ' number, so ".500" is stored as 0.5.
                                                        dRow("size") = CDbl(Format((versionOfFile.Size / (1024 * 1024)), "#.000"))
                                                        Dim ColumnName As String = listField.Title
                                                        Dim ColumnValue As Object = Nothing
                                                        If Not (ColumnName Is Nothing) Then
                                                            dRow("changed_Field") = ColumnName

                                                            ' The value is read from the matched earlier item
                                                            ' version, not from the current item.
                                                            ColumnValue = itmVersion(listField.InternalName)
                                                        End If
                                                        If Not (ColumnValue Is Nothing) Then
                                                            Dim ColumnWiseValue As String = ColumnValue.ToString()

                                                            If listField.InternalName = "RelatedItems" AndAlso listField.Type = SPFieldType.Invalid Then
                                                                ColumnWiseValue = itmVersion(listField.InternalName)
                                                                If ColumnWiseValue.Contains("[") AndAlso ColumnWiseValue.Contains("]") Then

                                                                    ColumnWiseValue = ColumnWiseValue.TrimStart("[")
                                                                    ColumnWiseValue = ColumnWiseValue.TrimEnd("]")
                                                                End If
                                                                Dim iresult As Integer = 0
                                                                Dim strArr() As String
                                                                strArr = ColumnWiseValue.Split("}")

                                                                If strArr.Count <= 0 Then
                                                                    iresult = 0
                                                                Else
                                                                    iresult = strArr.Count - 1
                                                                End If
                                                                ColumnWiseValue = IIf(iresult <= 1, iresult.ToString & " related item", iresult.ToString & " related items")

                                                            Else
                                                                ColumnWiseValue = TypeRelatedValuesFormatting(listField.InternalName, ColumnWiseValue, listField.Type, listField)
                                                                ColumnWiseValue = ColumnBasedValueFormatting(listField.InternalName, ColumnWiseValue, listItem)

                                                            End If
                                                            dRow("changed_Value") = ColumnWiseValue
                                                        Else
                                                            dRow("changed_Value") = ""
                                                        End If
                                                        dtVersionHistory.Rows.Add(dRow)
                                                        If dRow IsNot Nothing Then
                                                            dRow = Nothing
                                                        End If
                                                        ' These rows stay in the table after Update. Once
                                                        ' inserted they are Unchanged, so later Update calls
                                                        ' insert only the newly added row.
                                                        daVersionHistory.Update(dtVersionHistory)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' A file without a list item still gets a current-version row,
                                ' with changed_Field and changed_Value left unset.
                                Dim dRow As DataRow = dtVersionHistory.NewRow
                                dRow("item_Url") = file.Url
                                dRow("latest_Version") = file.MajorVersion & "." & file.MinorVersion
                                dRow("number_Of_Versions") = file.Versions.Count + 1
                                dRow("JobID") = _reportManager.JobID
                                ' DataRow column lookup falls back to a case-insensitive match, so
                                ' "version_ID" fills the same column as "version_Id" above.
                                dRow("version_ID") = file.MajorVersion & "." & file.MinorVersion
                                dRow("created_By") = file.Author.LoginName
                                dRow("created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated)
                                dRow("modified_By") = file.ModifiedBy.LoginName
                                dRow("modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeLastModified)
                                dRow("size") = Format((file.TotalLength / (1024 * 1024)), "#.000")
                                dtVersionHistory.Rows.Add(dRow)
                                If dRow IsNot Nothing Then
                                    dRow = Nothing
                                End If
                                daVersionHistory.Update(dtVersionHistory)

                                Dim version As SPFileVersionCollection
                                version = file.Versions

                                ' Then one row per earlier file version, each without field data,
                                ' labelled from the same source control property as the field rows
                                ' above.
                                For Each versionOfFile As SPFileVersion In version

                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    If Not (versionOfFile Is Nothing) Then
                                        Dim dRow2 As DataRow = dtVersionHistory.NewRow
                                        ' By the same case-insensitive lookup, "Item_Url" fills
                                        ' the item_Url column.
                                        dRow2("Item_Url") = file.Url
                                        dRow2("latest_Version") = Mid(file.Properties("vti_sourcecontrolversion"), 2)
                                        dRow2("number_Of_Versions") = file.Versions.Count + 1
                                        dRow2("version_ID") = Mid(versionOfFile.Properties("vti_sourcecontrolversion"), 2)
                                        dRow2("created_By") = file.Author.LoginName
                                        dRow2("created_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(file.TimeCreated)
                                        dRow2("modified_By") = versionOfFile.CreatedBy.LoginName
                                        dRow2("modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(versionOfFile.Created)
                                        dRow2("size") = CDbl(Format((versionOfFile.Size / (1024 * 1024)), "#.000"))
                                        dRow2("JobID") = _reportManager.JobID
                                        dtVersionHistory.Rows.Add(dRow2)
                                        If dRow2 IsNot Nothing Then
                                            dRow2 = Nothing
                                        End If
                                        daVersionHistory.Update(dtVersionHistory)
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' Subfolders are handled after all files of this folder. Each recursive call
                    ' has its own Try, so a failure inside one subfolder is logged there and this
                    ' loop moves on to the next subfolder.
                    For Each spFolders As SPFolder In folder.SubFolders

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        ' Folders named Forms, in any letter case, are skipped. Every other
                        ' subfolder is walked with the same web and list.
                        If Not (spFolders Is Nothing) AndAlso Not spFolders.Name.ToUpper() = "FORMS" Then
                            WriteListVersionHistoryReportInfoIntoDB(web, list, spFolders)
                        End If
                    Next
                End If
            Else
                ' Non-library lists walk every item returned by list.Items. The folder argument
                ' plays no part here and no recursion happens.
                If Not (list Is Nothing) Then
                    For Each listItem As SPListItem In list.Items

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        If Not listItem Is Nothing Then
                            Dim itmVersion As SPListItemVersion
                            Dim listVersionCollection As SPListItemVersionCollection = listItem.Versions

                            If Not (listVersionCollection Is Nothing) Then

                                ' The current version is needed only to supply latest_Version for
                                ' every row of this item, so the item must have a version marked
                                ' current. The rows themselves come from the loop below.
                                For Each currentVersionOfitem As SPListItemVersion In listVersionCollection

                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    If currentVersionOfitem.IsCurrentVersion Then
                                        itmVersion = currentVersionOfitem
                                        Exit For
                                    End If
                                Next

                                ' Every item version, the current one included, produces one row
                                ' per field shown in version history. An item with 3 versions and
                                ' 4 such fields writes 12 rows.
                                For Each versionOfItem As SPListItemVersion In listVersionCollection

                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    If Not versionOfItem Is Nothing Then

                                        Dim fieldCollection As SPFieldCollection
                                        fieldCollection = versionOfItem.Fields

                                        If Not fieldCollection Is Nothing Then
                                            For Each fieldinfoItem As SPField In fieldCollection

                                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                                    Return
                                                End If
                                                If Not fieldinfoItem Is Nothing AndAlso fieldinfoItem.ShowInVersionHistory Then
                                                    Dim dRow As DataRow = dtVersionHistory.NewRow

                                                    dRow("item_Url") = listItem.Url.ToString
                                                    dRow("latest_Version") = itmVersion.VersionLabel.ToString
                                                    ' The item version collection includes the current
                                                    ' version, so its own count is stored with no one
                                                    ' added.
                                                    dRow("Number_Of_Versions") = listVersionCollection.Count()
                                                    ' VersionId is stored divided by 512: 1024 gives 2,
                                                    ' and a value that is not a multiple of 512 gives a
                                                    ' fraction, as 1025 gives 2.001953125.
                                                    dRow("version_Id") = versionOfItem.VersionId / 512

                                                    ' The item's Author value is cut after its first
                                                    ' "#", so "7;#Owner" becomes "Owner". Text without
                                                    ' "#" is kept whole. The same author goes on every
                                                    ' row of the item.
                                                    Dim createdBy As String = listItem("Author").ToString()
                                                    If createdBy.Contains("#") Then
                                                        createdBy = createdBy.Substring(createdBy.IndexOf("#") + 1)
                                                    End If

                                                    dRow("created_By") = createdBy

                                                    dRow("JobID") = _reportManager.JobID
                                                    ' Created is stored as the item returns it, without
                                                    ' the regional time zone conversion that is applied
                                                    ' to modified_Date.
                                                    dRow("created_Date") = listItem("Created")
                                                    ' The modifier is the user who created this version,
                                                    ' read through its user object.
                                                    dRow("modified_By") = versionOfItem.CreatedBy.User.LoginName
                                                    dRow("modified_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(versionOfItem.Created)

                                                    Dim ColumnValue As Object = Nothing

                                                    Dim Columnname As String = fieldinfoItem.Title
                                                    ' Here an empty title, not only a missing one,
                                                    ' leaves the field unnamed and the value blank.
                                                    If Not String.IsNullOrEmpty(Columnname) Then
                                                        dRow("changed_Field") = Columnname
                                                        ColumnValue = versionOfItem(fieldinfoItem.InternalName)
                                                    End If

                                                    If Not ColumnValue Is Nothing Then
                                                        Dim ColumnWiseValue As String = ColumnValue.ToString()

                                                        If fieldinfoItem.InternalName = "RelatedItems" AndAlso fieldinfoItem.Type = SPFieldType.Invalid Then
                                                            ' The related-item count is read from the version
                                                            ' of this row.
                                                            ColumnWiseValue = versionOfItem(fieldinfoItem.InternalName)
                                                            If ColumnWiseValue.Contains("[") AndAlso ColumnWiseValue.Contains("]") Then

                                                                ColumnWiseValue = ColumnWiseValue.TrimStart("[")
                                                                ColumnWiseValue = ColumnWiseValue.TrimEnd("]")
                                                            End If
                                                            Dim iresult As Integer = 0
                                                            Dim strArr() As String
                                                            strArr = ColumnWiseValue.Split("}")
                                                            If strArr.Count <= 0 Then
                                                                iresult = 0
                                                            Else
                                                                iresult = strArr.Count - 1
                                                            End If
                                                            ColumnWiseValue = IIf(iresult <= 1, iresult.ToString & " related item", iresult.ToString & " related items")

                                                        Else
                                                            ' In this branch the type formatter receives the
                                                            ' item, which the attachments case reads. The column
                                                            ' formatter gets no item, although its ImageSize
                                                            ' case reads one.
                                                            ColumnWiseValue = TypeRelatedValuesFormatting(fieldinfoItem.InternalName, ColumnWiseValue, fieldinfoItem.Type, fieldinfoItem, listItem)
                                                            ColumnWiseValue = ColumnBasedValueFormatting(fieldinfoItem.InternalName, ColumnWiseValue)
                                                        End If

                                                        dRow("changed_Value") = ColumnWiseValue
                                                    Else
                                                        dRow("changed_Value") = ""
                                                    End If

                                                    ' Rows here are not cleared after Update. Once
                                                    ' inserted they are Unchanged, so they are not sent
                                                    ' again.
                                                    dtVersionHistory.Rows.Add(dRow)

                                                    If dRow IsNot Nothing Then
                                                        dRow = Nothing
                                                    End If

                                                    daVersionHistory.Update(dtVersionHistory)
                                                End If
                                            Next
                                        End If
                                    End If
                                Next

                            End If

                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The error is logged to both logs. Files, items or subfolders not yet reached in
            ' this call are skipped. A row whose insert failed is dropped, so that later
            ' inserts do not send it again.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "WriteListVersionHistoryReportInfoIntoDB()", _
                               New String() {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            dtVersionHistory.Rows.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Type Values Formatting
    ''' </summary>
    Private Function TypeRelatedValuesFormatting(ByVal ColumnName As String, ByVal ColumnValue As String, ByVal ColumnType As SPFieldType, ByVal field As SPField, Optional ByVal listItem As SPListItem = Nothing) As String
        ' Turns a raw stored field value into report text according to the field's type; types
        ' without a case pass through unchanged. Several cases have their own Try, which logs and
        ' keeps the value as processed so far. Any other error reaches the outer catch, which also
        ' returns the value as it stands.
        Try
            ' A cancelled job gets the raw value back, so no more work is done for this field.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return ColumnValue
            End If
            Select Case ColumnType
                Case SPFieldType.WorkflowStatus
                    ' The text is compared with numbers through implicit conversion, so "2" gives
                    ' "In Progress". Codes without a case stay as they are. Non-numeric text
                    ' throws and reaches the outer catch with the value unchanged.
                    Select Case ColumnValue
                        Case 0
                            ColumnValue = "Not Started"
                        Case 1
                            ColumnValue = "Failed on Start"
                        Case 2
                            ColumnValue = "In Progress"
                        Case 3
                            ColumnValue = "Error Occurred"
                        Case 4
                            ColumnValue = "Canceled"
                        Case 5
                            ColumnValue = "Completed"
                        Case 6
                            ColumnValue = "Failed on Start (retrying)"
                        Case 7
                            ColumnValue = "Error Occurred (retrying)"
                        Case 15
                            ColumnValue = "Canceled"
                        Case 16
                            ColumnValue = "Approved"
                        Case 17
                            ColumnValue = "Rejected"
                        Case Else
                            ColumnValue = ColumnValue
                    End Select
                Case SPFieldType.Lookup
                    Try
                        ' The positions of every "#" decide the path: more than one takes the
                        ' multi-part loop, and otherwise only the text after the first "#" is
                        ' kept.
                        Dim indexlist As New List(Of Integer)
                        For index As Integer = 0 To ColumnValue.Length - 1
                            If ColumnValue.ElementAt(index).ToString = "#" Then
                                indexlist.Add(index)
                            End If
                        Next
                        ' With several "#", each step takes the text between the next "#" and the
                        ' following ";", keeping only the even-numbered steps, and then the text
                        ' after the last "#" is appended. For "1;#Alpha;#2;#Beta" the steps give
                        ' "Alpha" (kept) and "2" (skipped), so the result is "Alpha; Beta".
                        If indexlist.Count > 1 Then
                            Dim LookupValue As String = ""
                            Dim ListedValue As String = ""
                            ListedValue = ColumnValue
                            ' The loop runs to indexlist.Count but exits at Count - 1, so with n
                            ' "#" it performs n - 1 steps.
                            For cnt As Integer = 0 To indexlist.Count
                                If cnt = indexlist.Count - 1 Then
                                    Exit For
                                Else
                                    ' Each step cuts from the next "#". tempValue then restores
                                    ' the remaining text, so the following step starts after this
                                    ' "#".
                                    ListedValue = ListedValue.Substring(ListedValue.IndexOf("#") + 1)
                                    Dim tempValue As String = ListedValue
                                    ListedValue = ListedValue.Substring(0, ListedValue.IndexOf(";"))
                                    If (cnt Mod 2 = 0) Then
                                        LookupValue = LookupValue & ListedValue & "; "
                                    End If
                                    ListedValue = tempValue
                                End If
                            Next
                            ColumnValue = ColumnValue.Substring(ColumnValue.LastIndexOf("#") + 1)
                            ColumnValue = LookupValue & ColumnValue
                        Else
                            ' With one "#" the text after it is kept, so "3;#Gamma" becomes
                            ' "Gamma". With none, IndexOf gives -1 and the whole value is kept.
                            ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                        End If
                        ' DateTime.Parse reads the text after the next "#" using the current
                        ' culture. The result is treated as UTC and converted to the web's
                        ' regional zone, not the server's zone. It is then written in
                        ' invariant format. A parse failure is logged below and leaves the
                        ' value as cut so far.
                        If ColumnValue.Contains("datetime") Then
                            ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                            Dim iDate As DateTime = DateTime.Parse(ColumnValue)
                            iDate = field.ParentList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(iDate)
                            ColumnValue = iDate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        ElseIf ColumnValue.Contains(";#") Then
                            ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                        ElseIf ColumnValue.Contains(",#") Then
                            ColumnValue = ColumnValue.Substring(0, ColumnValue.IndexOf(","))
                        ElseIf ColumnValue.Contains("#") Then
                            ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting() - Type.LookuP", _
                              New String() {ex.Message})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                ' Invalid-type values are treated as ";"-separated entries whose shown part ends
                ' at "|". With two or more "|", the first entry's part is taken from the start and
                ' each later one from after the next ";", so "A|1;B|2;C|3" gives "A; B; C". One
                ' "|" keeps the text before it, so "A|1" gives "A". With no "|" the value is
                ' unchanged.
                Case SPFieldType.Invalid
                    Try
                        Dim indexList As New List(Of Integer)

                        For index As Integer = 0 To ColumnValue.Length - 1
                            If ColumnValue.ElementAt(index).ToString = "|" Then
                                indexList.Add(index)
                            End If
                        Next

                        Dim result As String
                        If indexList.Count > 1 Then
                            Dim LookupValue As String = ""
                            Dim ListedValue As String = ""
                            ListedValue = ColumnValue
                            For cnt As Integer = 0 To indexList.Count
                                If cnt = indexList.Count - 1 Then
                                    Exit For
                                Else
                                    If cnt = 0 Then
                                        LookupValue = LookupValue & ListedValue.Substring(0, ListedValue.IndexOf("|")) & "; "
                                    End If
                                    ListedValue = ListedValue.Substring(ListedValue.IndexOf(";") + 1)
                                    Dim tempValue As String = ListedValue
                                    ListedValue = ListedValue.Substring(0, ListedValue.IndexOf("|"))
                                    LookupValue = LookupValue & ListedValue & "; "
                                    ListedValue = tempValue
                                End If
                            Next
                            ' Drops the trailing "; " added after the last entry.
                            result = LookupValue.Substring(0, LookupValue.Length - 2)
                            ColumnValue = result
                        ElseIf ColumnValue.Contains("|") Then
                            ColumnValue = ColumnValue.Substring(0, ColumnValue.IndexOf("|"))
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting() - Type.Invalid()", New String() {ex.Message})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                ' Only the exact strings "True" and "False" are mapped; any other text is kept.
                Case SPFieldType.AllDayEvent
                    If ColumnValue.Equals("True") Then
                        ColumnValue = "Yes"
                    ElseIf ColumnValue.Equals("False") Then
                        ColumnValue = "No"
                    End If
                ' Needs the list item, because the file names come from its Attachments. "True"
                ' with attachments "a.txt" and "b.png" gives "Yes - a.txt; b.png", and with none
                ' it gives "Yes". Without a list item the call throws, and the outer catch returns
                ' an empty value, since ColumnValue was already cleared.
                Case SPFieldType.Attachments
                    If ColumnValue.Equals("True") Then
                        ColumnValue = ""
                        Dim arrCollection As SPAttachmentCollection
                        arrCollection = listItem.Attachments

                        For index As Integer = 0 To arrCollection.Count - 1
                            ColumnValue = ColumnValue & arrCollection(index) & "; "
                        Next

                        ' TrimEnd removes every trailing space and then every trailing semicolon,
                        ' clearing the "; " after the last name.
                        If ColumnValue.EndsWith("; ") Then
                            ColumnValue = ColumnValue.TrimEnd(" ")
                            ColumnValue = ColumnValue.TrimEnd(";")
                        End If

                        If ColumnValue = "" Then
                            ColumnValue = "Yes"
                        Else
                            ColumnValue = "Yes" & " - " & ColumnValue
                        End If

                    ElseIf ColumnValue.Equals("False") Then
                        ColumnValue = "No"
                    End If
                ' Values carrying "<div" markup are parsed as XML and reduced to their text, so
                ' "<div>Hi <b>there</b></div>" gives "Hi there". Markup that is not well-formed
                ' XML fails to load, and the raw value is kept.
                Case SPFieldType.Computed
                    If ColumnValue.Contains("<div") Then
                        Dim myXml As New Xml.XmlDocument
                        ' With no resolver, loading does not fetch external resources that the
                        ' markup refers to.
                        myXml.XmlResolver = Nothing
                        Try
                            myXml.LoadXml(ColumnValue)
                            ColumnValue = myXml.InnerText
                        Catch ex As Exception
                            ColumnValue = ColumnValue
                        End Try
                    End If

                ' Same markup stripping as for computed fields.
                Case SPFieldType.Note
                    If ColumnValue.Contains("<div") Then
                        Dim myXml As New Xml.XmlDocument
                        myXml.XmlResolver = Nothing
                        Try
                            myXml.LoadXml(ColumnValue)
                            ColumnValue = myXml.InnerText

                        Catch ex As Exception
                            ColumnValue = ColumnValue
                        End Try
                    Else
                        ColumnValue = ColumnValue
                    End If
                Case SPFieldType.Text
                    If ColumnValue.Contains("<div") Then
                        Dim myXml As New Xml.XmlDocument
                        myXml.XmlResolver = Nothing
                        Try
                            myXml.LoadXml(ColumnValue)
                            ColumnValue = myXml.InnerText
                        Catch ex As Exception
                            ColumnValue = ColumnValue
                        End Try
                    Else
                        ColumnValue = ColumnValue
                    End If
                ' User values keep the text after each "#" up to the next ";" on even steps, then
                ' append the text after the last "#": "5;#UserA;#6;#UserB" gives "UserA; UserB".
                ' With a single "#" no step runs, so "5;#UserA" gives "UserA".
                Case SPFieldType.User
                    Dim indexlist As New List(Of Integer)
                    Try
                        For index As Integer = 0 To ColumnValue.Length - 1
                            If ColumnValue.ElementAt(index).ToString = "#" Then
                                indexlist.Add(index)
                            End If
                        Next

                        If indexlist.Count <> 0 Then
                            Dim UserValue As String = ""
                            Dim ListedValue As String = ""
                            ListedValue = ColumnValue
                            For cnt As Integer = 0 To indexlist.Count
                                If cnt = indexlist.Count - 1 Then
                                    Exit For
                                Else
                                    ListedValue = ListedValue.Substring(ListedValue.IndexOf("#") + 1)
                                    Dim tempValue As String = ListedValue
                                    ListedValue = ListedValue.Substring(0, ListedValue.IndexOf(";"))

                                    If (cnt Mod 2 = 0) Then
                                        UserValue = UserValue & ListedValue & "; "
                                    End If
                                    ListedValue = tempValue
                                End If
                            Next
                            ColumnValue = ColumnValue.Substring(ColumnValue.LastIndexOf("#") + 1)
                            ColumnValue = UserValue & ColumnValue
                        Else
                            If ColumnValue.Contains(";#") Then
                                ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                            ElseIf ColumnValue.Contains(",#") Then
                                ColumnValue = ColumnValue.Substring(0, ColumnValue.IndexOf(","))
                            End If
                        End If
                    Catch ex As Exception
                        ' A failing step, such as a segment with no ";" after its "#", lands here.
                        ' Values containing ";#" keep the text after the last "#"; any other value
                        ' is logged and kept as given.
                        If ColumnValue.Contains(";#") Then
                            ColumnValue = ColumnValue.Substring(ColumnValue.LastIndexOf("#") + 1)
                        Else
                            ColumnValue = ColumnValue
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting() - Type.User()", New String() {ex.Message})
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                        End If
                    End Try

                Case SPFieldType.Calculated
                    ' A calculated value keeps the text after its first "#". For example,
                    ' "x;#5" becomes "5". Date results follow the same parse and regional
                    ' time zone rule as the lookup case.
                    If ColumnValue.Contains("datetime") Then
                        ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                        Dim iDate As DateTime = DateTime.Parse(ColumnValue)
                        iDate = field.ParentList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(iDate)
                        ColumnValue = iDate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ElseIf ColumnValue.Contains("#") Then
                        ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                    End If

                ' Choices are taken from between each "#" and the next ";" and joined with ", ",
                ' so ";#Red;#Blue;#" gives "Red, Blue". With at most one "#", the text after it is
                ' kept, or the whole value when there is none.
                Case SPFieldType.MultiChoice
                    Dim indexlist As New List(Of Integer)
                    Try
                        For index As Integer = 0 To ColumnValue.Length - 1
                            If ColumnValue.ElementAt(index).ToString = "#" Then
                                indexlist.Add(index)
                            End If
                        Next
                        If indexlist.Count > 1 Then
                            Dim UserValue As String = ""
                            Dim ListedValue As String = ""
                            ListedValue = ColumnValue
                            For cnt As Integer = 0 To indexlist.Count
                                If cnt = indexlist.Count - 1 Then
                                    Exit For
                                Else
                                    ListedValue = ListedValue.Substring(ListedValue.IndexOf("#") + 1)
                                    Dim tempValue As String = ListedValue
                                    ListedValue = ListedValue.Substring(0, ListedValue.IndexOf(";"))
                                    UserValue = UserValue & ListedValue & ", "
                                    ListedValue = tempValue
                                End If
                            Next
                            ' Cuts at the last comma, which removes the trailing ", ".
                            ColumnValue = UserValue.Substring(0, UserValue.LastIndexOf(","))
                        Else
                            ColumnValue = ColumnValue.Substring(ColumnValue.IndexOf("#") + 1)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting() - Type.MulitChoice()", New String() {ex.Message})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                ' Percentage number fields are shown as percents. When the value has no "%" and
                ' the field schema's root element has Percentage set to exactly "TRUE", "0.25"
                ' becomes "25 %". Other numbers pass through unchanged.
                Case SPFieldType.Number
                    Dim document As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                    document.XmlResolver = Nothing
                    Try
                        ' The schema is loaded with no resolver. A load or number conversion
                        ' failure is logged, and the value is kept.
                        document.LoadXml(field.SchemaXml)
                        Dim NodeValue As String = ""
                        If Not ColumnValue.Contains("%") Then
                            ' InnerXml is searched first, so GetAttribute runs only when the word
                            ' appears somewhere in the schema. The attribute itself is read from
                            ' the root element.
                            If document.InnerXml.Contains("Percentage") Then
                                NodeValue = document.DocumentElement.GetAttribute("Percentage")
                            End If
                            If NodeValue = "TRUE" Then
                                ' CDbl and the implicit conversion back to text both use the
                                ' current culture.
                                ColumnValue = (CDbl(ColumnValue) * 100)
                                ColumnValue = ColumnValue.ToString()
                                ColumnValue = ColumnValue & " %"
                            End If
                        End If
                    Catch ex As Exception
                        ColumnValue = ColumnValue
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting() - Type.Number", New String() {ex.Message})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                Case SPFieldType.Currency
                    '' no formatting needed for Currency - Only for culture change
                Case SPFieldType.CrossProjectLink
                    ' Both Boolean text and "0"/"1" are mapped to Yes or No; anything else is
                    ' kept.
                    If ColumnValue.Equals("True") Then
                        ColumnValue = "Yes"
                    ElseIf ColumnValue = ("False") Then
                        ColumnValue = "No"
                    ElseIf ColumnValue.Equals("0") Then
                        ColumnValue = "No"
                    ElseIf ColumnValue.Equals("1") Then
                        ColumnValue = "Yes"
                    End If
                Case SPFieldType.Recurrence
                    If ColumnValue.Equals("True") Then
                        ColumnValue = "Yes"
                    ElseIf ColumnValue.Equals("False") Then
                        ColumnValue = "No"
                    End If

                ' Moderation status codes 0 to 4 become the names below; any other text is kept.
                Case SPFieldType.ModStat
                    If ColumnValue.Equals("0") Then
                        ColumnValue = "Approved"
                    ElseIf ColumnValue.Equals("1") Then
                        ColumnValue = "Rejected"
                    ElseIf ColumnValue.Equals("2") Then
                        ColumnValue = "Pending"
                    ElseIf ColumnValue.Equals("3") Then
                        ColumnValue = "Draft"
                    ElseIf ColumnValue.Equals("4") Then
                        ColumnValue = "Scheduled"
                    End If

            End Select
        Catch ex As Exception
            ' Errors not handled inside a case, such as non-numeric workflow text or a missing
            ' list item for attachments, are logged here. The value is returned as it stood when
            ' the error happened.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "TypeRelatedValuesFormatting()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

        Return ColumnValue
    End Function

    ''' <summary>
    ''' Column Based Values Formatting
    ''' </summary>
    Private Function ColumnBasedValueFormatting(ByVal col As String, ByVal value As String, Optional ByVal listItem As SPListItem = Nothing) As String
        ' Applies formatting tied to particular internal column names after the type formatter has
        ' run. Any other column is returned unchanged, and a failure is logged with the value
        ' returned as it stood.
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return value
            End If
            Select Case col
                Case "FileSizeDisplay"
                    ' The text must parse as an Int32; decimals or larger numbers throw, and the
                    ' value is returned unchanged. Dividing by 1024 gives a Double, which is
                    ' rounded to the nearest whole number, ties to even, when stored back in the
                    ' Integer: 2048 and 1536 both give 2, and 2560 also gives 2.
                    Dim iresult As Integer = Integer.Parse(value)
                    If (iresult > 0) Then
                        iresult = iresult / 1024

                        value = iresult.ToString
                        value = String.Format(value, "#00.0")

                        ' Positive sizes that round to 0, such as 300 bytes, are shown as 1, so a
                        ' non-empty file does not read "0 KB".
                        If (value = "0") Then value = "1"
                    Else
                        ' Zero or negative sizes become "0", and " KB" is appended on every path,
                        ' so 0 gives "0 KB".
                        value = 0
                    End If
                    value = value + " KB"
                ' Same conversion as FileSizeDisplay, so 2048 gives "2 KB".
                Case "File_x0020_Size"
                    Dim iresult As Integer = Integer.Parse(value)
                    If (iresult > 0) Then
                        iresult = iresult / 1024


                        value = iresult.ToString
                        value = String.Format(value, "#00.0")

                        If (value = "0") Then value = "1"
                    Else
                        value = 0
                    End If
                    value = value + " KB"

                ' Appends " x " and the item's ImageHeight to the value, so "800" with a height of
                ' 600 gives "800 x 600". It requires a list item; without one the lookup throws,
                ' the error is logged, and the value comes back unchanged.
                Case "ImageSize"
                    Dim size As String = listItem("ImageHeight").ToString()
                    value = value + " x " + size

            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("VersionHistoryDataCollector", "ColumnBasedValueFormatting()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
        Return value
    End Function

#End Region

End Class
