' Collects the metadata of a SharePoint list's items, as seen through one view or one content
' type, into a SQL Server table created for each report job. The constructor resolves the job's
' user and opens the web under that user's token. CollectReportData then settles which view to
' use, builds column definitions with ListMetadataCollections, creates ReportListItemMetadata plus
' the job id, and fills the shared DataTable with that table's empty schema.
' GetListMetadataInformation sends view fields to WriteListMetadataInformationIntoDB and
' GetMetadata, or visible content-type fields to WriteListContentTypeMetadataInformationIntoDB,
' and the folder walkers handle subfolders. Every row has seven fixed columns followed by one cell
' per field, in the order the columns were declared, and older item versions become extra rows.
' The job's cancel flag is polled throughout, and errors are written to the error log and the
' report log rather than thrown.
Imports System.Globalization
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Server.Search.Administration
Imports Pelvera.DockitSPMgrService.UsageReport
Imports System.Xml.Linq


''' <summary>
''' The methods share instance fields rather than passing values, so the helpers rely on
''' CollectReportData having set _spList, _content, _TablenameOfCollector and the adapter before
''' they run.
''' </summary>
Public Class ListItemMetadataDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the site URL, user id, connection string and job id, and is polled through
    ''' IsCancelRequested before most steps so a cancelled job stops between items or fields.
    ''' </summary>
    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Opened by CollectReportData and left open, so every adapter Update on this instance reuses
    ''' the same connection.
    ''' </summary>
    Dim _conn As SqlConnection
    Dim _user As SPUser
    ''' <summary>
    ''' Web opened under the report user's token; its Url and Title fill the Web_URL and Web_Title
    ''' cells of every row the writers build.
    ''' </summary>
    Dim _web As SPWeb = Nothing
    Dim _weburl As String
    ''' <summary>
    ''' Used as a small row buffer. It receives the job table's columns from an empty Fill, then
    ''' each item's row is added and sent to SQL by _dataadapter.Update. The seven fixed cells are
    ''' addressed by column name and field values by position from 7. The schema declares jobID, and
    ''' web_URL in the content-type variant, while rows set JobID and Web_URL; DataRow lookup by
    ''' name falls back to a case-insensitive match, so both resolve.
    ''' </summary>
    Dim _datatable As New DataTable
    ''' <summary>
    ''' Its INSERT comes from a SqlCommandBuilder over SELECT * on the job table, so each Update
    ''' turns newly added rows into INSERT statements.
    ''' </summary>
    Dim _dataadapter As New SqlDataAdapter
    ''' <summary>
    ''' Name of the job's table, "ReportListItemMetadata" followed by the job id; set in
    ''' CollectReportData and used to rebuild the SELECT command after each Update.
    ''' </summary>
    Dim _TablenameOfCollector As String
    Dim _commonFunctions As New CommonFunctions()
    ''' <summary>
    ''' Collection mode. "View" makes GetListMetadataInformation use the fields of the view titled
    ''' _content and makes ListMetadataCollections declare view columns. Any other value takes the
    ''' content-type path, and ListMetadataCollections declares content-type columns only for the
    ''' value "ContentType".
    ''' </summary>
    Dim _view As String = "View"
    ''' <summary>
    ''' Name of the view or content type being reported. "Default" (or empty) is replaced by the
    ''' list's default view title on the first CollectReportData call. Later code compares it with
    ''' view titles, content type names and each item's ContentType display value.
    ''' </summary>
    Dim _content As String = "Default"
    ''' <summary>
    ''' Root web of the site at _weburl, set by GetListMetadataInformation; GetRelatedItemsName
    ''' resolves web and list ids relative to it.
    ''' </summary>
    Dim _contentweb As SPWeb = Nothing
    ''' <summary>
    ''' The list being reported, set at the start of CollectReportData; the helpers read it for
    ''' URLs, titles, queries and item lookups alongside their own list parameter.
    ''' </summary>
    Dim _spList As SPList

    ''' <summary>
    ''' Sets the manager's Category to "List" and resolves the job's user by numeric id through a
    ''' web opened under the process's own context. It then opens _web again under that user's token
    ''' so later reads see only what that user may see. The SQL connection is created here but
    ''' opened in CollectReportData. There is no handler, so a failed lookup or site open throws out
    ''' of the constructor.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"
        _weburl = _reportManager.Url
        _datatable = New DataTable()
        ' The first site and web serve only for the user lookup and are disposed by the Using
        ' blocks before the token-based site is opened.
        Using sitc As New SPSite(_reportManager.Url)
            Using Web As SPWeb = sitc.OpenWeb()
                ' UserID is converted with Convert.ToInt32, so non-numeric text throws a
                ' FormatException, and an id not present in AllUsers throws from GetByID.
                _user = Web.AllUsers.GetByID(Convert.ToInt32(_reportManager.UserID))
            End Using
        End Using
        ' Opening SPSite with the user's UserToken makes _web, and everything read through it,
        ' subject to that user's permissions instead of the process account's.
        _web = New SPSite(_reportManager.Url, _user.UserToken).OpenWeb()
        _conn = New SqlConnection(_reportManager.ConnectionString)
    End Sub

    ''' <summary>
    ''' Entry point for one list; only the list argument is read, and web, listItem and
    ''' webApplication exist for the interface. Order matters: _content must be resolved before the
    ''' schema is built, the table must exist before the adapter's SELECT can describe it, and Fill
    ''' must run before rows are created. Any exception is logged to both logs and not rethrown, so
    ''' the caller sees a normal return.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try
            _spList = list

            ' A cancelled job returns here before the table is created; the same check runs again
            ' before the row-writing phase.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            If _view = "" Then
                _view = _view
            End If

            Dim columns As String
            ' When _content is "Default" (any case) or empty, it becomes the title of the view
            ' flagged DefaultView; both branches do the same work. _content is not reset
            ' afterwards, so a later call on the same instance keeps the title picked here.
            If String.Equals(_content, "Default", StringComparison.InvariantCultureIgnoreCase) Then
                For Each views As SPView In list.Views
                    If views.DefaultView Then
                        _content = views.Title
                    End If
                Next
            ElseIf _content = "" Then
                For Each views As SPView In list.Views
                    If views.DefaultView Then
                        _content = views.Title
                    End If
                Next
            End If

            ' Builds the column definitions from the chosen view's fields, or from a content
            ' type's fields in content-type mode; ListMetadataCollections also adds a [Version]
            ' column and returns "" when nothing matched.
            columns = ListMetadataCollections(list, _content, _view)

            ' The connection is opened only if it is not already open, so repeated calls on one
            ' instance reuse it.
            If _conn.State <> ConnectionState.Open Then
                _conn.Open()
            End If

            ' Appended last so it follows the field and [Version] columns, keeping field values at
            ' positions 7 onward. SQL Server fills the identity, and the command builder leaves
            ' auto-increment columns out of the INSERT it generates.
            columns += ",[Id] int identity(1,1)"

            ' One table per job, named with the job id appended; for example, job 42 writes to
            ' ReportListItemMetadata42. If that table already exists, ExecuteNonQuery throws and
            ' the catch ends the call before any row is written.
            Dim tableCmd As String = "CREATE TABLE ReportListItemMetadata" + _reportManager.JobID.ToString() + "  (" & columns & ")"
            Dim createCmd As SqlCommand = New SqlCommand(tableCmd, _conn)
            createCmd.ExecuteNonQuery()

            _TablenameOfCollector = "ReportListItemMetadata" + _reportManager.JobID.ToString() + ""

            ' SELECT * gives the command builder the table's schema to derive the INSERT; the
            ' InsertCommand taken from it is the one every later Update uses.
            _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
            Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_dataadapter)
            _dataadapter.InsertCommand = commandBuilder.GetInsertCommand()

            _TablenameOfCollector = "ReportListItemMetadata" + _reportManager.JobID.ToString() + ""

            ' Fill against the freshly created, empty table adds no rows, but it gives _datatable
            ' the job table's columns in table order, which NewRow and the positional writes from
            ' index 7 rely on.
            _dataadapter.Fill(_datatable)

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            ' Reads the items and writes them to the job table row by row.
            GetListMetadataInformation()


        Catch ex As Exception
            ' Logged under the web URL and the job id; nothing is rethrown.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "CollectReportData()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Chooses between view-based and content-type-based collection using _view and whether a view
    ''' titled _content exists. It then hands the field list to the matching writer and finally
    ''' disposes _web.
    ''' </summary>
    Private Sub GetListMetadataInformation()

        Try

            ' Opens the site at _weburl and keeps its root web in _contentweb. The filter keeps
            ' only webs whose IsRootWeb is set, and a site collection has one root web, so the
            ' loop leaves that web.
            Dim _weblist As IEnumerable(Of SPWeb) = New SPSite(_weburl).AllWebs.Where(Function(a) a.IsRootWeb).[Select](Function(a) a)
            If _weblist IsNot Nothing Then
                For Each kvp As SPWeb In _weblist
                    _contentweb = kvp
                Next
            End If
            Dim metaDataItems As New List(Of String)(3)

            Dim fields As SPViewFieldCollection = Nothing

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            ' Looks for a view whose title matches _content, ignoring case; its ViewFields supply
            ' the internal names of the fields to report. No match leaves fields Nothing.
            For Each Views As SPView In _spList.Views
                If String.Equals(Views.Title, _content, StringComparison.InvariantCultureIgnoreCase) Then
                    fields = Views.ViewFields()
                    _content = Views.Title
                End If
            Next

            ' Two of the four combinations do work: view fields found in "View" mode, or no
            ' matching view outside "View" mode, where _content is then treated as a content type
            ' name. The other two combinations write nothing.
            If fields IsNot Nothing And String.Equals(_view, "View") Then

                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                WriteListMetadataInformationIntoDB(_web, _spList, fields)
            ElseIf fields Is Nothing And Not String.Equals(_view, "View") Then

                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                Dim ContentTypeFields As SPFieldCollection = Nothing
                Dim contentCollection As SPContentTypeCollection = _spList.ContentTypes

                ' Picks the content type whose name equals _content, ignoring case. If none
                ' matches, ContentTypeFields stays Nothing, the For Each below throws, and the
                ' catch logs the error.
                For Each content As SPContentType In contentCollection

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    If String.Equals(content.Name, _content, StringComparison.InvariantCultureIgnoreCase) Then
                        _content = content.Name

                        ContentTypeFields = content.Fields
                    End If
                Next

                Dim contentTypeFieldsList As New List(Of String)

                For Each contentTypeField As SPField In ContentTypeFields

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    ' Only visible fields are reported, by internal name, in the content type's
                    ' field order. ListMetadataCollections skips hidden fields in the same way
                    ' when it declares the columns, so positions line up.
                    If contentTypeField.Hidden = False Then
                        contentTypeFieldsList.Add(contentTypeField.InternalName)
                    End If
                Next

                ' Adds the version label as the last value, so it lands after the field columns
                ' where ListMetadataCollections places [Version].
                If Not contentTypeFieldsList.Contains("_UIVersionString") Then
                    contentTypeFieldsList.Add("_UIVersionString")
                End If
                WriteListContentTypeMetadataInformationIntoDB(_web, _spList, contentTypeFieldsList)
            End If
            ' The web opened under the user's token in the constructor is released once this list
            ' has been written.
            If _web IsNot Nothing Then
                _web.Dispose()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetListMetadataInformation()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

    End Sub

    '****************************VIEW METADATA COLLECTION START********************************************
    Private Sub WriteListMetadataInformationIntoDB(ByVal _weblist As SPWeb, ByVal list As SPList, Optional ByVal Fields As SPViewFieldCollection = Nothing)
        ' Turns the view's field list into the list of internal names to read and into a CAML
        ' query carrying the view's own filter and ordering, then passes both to GetMetadata.
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim originalContentName As String = _content

            Dim fieldCollectionItem As New List(Of String)
            Dim metadataViewCollection As New List(Of String)
            Dim viewfields As String = ""
            ' Copies the view's internal field names in view order. A field's position in this
            ' list decides its column, so values land at 7, 8, ... in the order
            ' ListMetadataCollections declared them.
            For i As Integer = 0 To Fields.Count - 1
                viewfields = viewfields & Fields(i) & "|"
                fieldCollectionItem.Add(Fields(i))
            Next

            ' _UIVersionString is appended only when the view lacks it, so its value follows the
            ' view fields and fills the column after them.
            If Not fieldCollectionItem.Contains("_UIVersionString") Then
                fieldCollectionItem.Add("_UIVersionString")
            End If

            ' Fetched by title (_content), so the view chosen in CollectReportData is used. The
            ' view's Query holds only the inner CAML, so it is wrapped; an empty Query gives
            ' "<View><Query></Query></View>", the text GetMetadata compares against.
            ' Scope.ToString() yields the enum name, such as "Default" or "Recursive".
            Dim View As SPView = _spList.Views(_content)
            Dim viewQuery As String = "<View><Query>"
            Dim viewAttributes As String = ""
            Dim viewFullQuery As String = viewQuery & View.Query & "</Query></View>"
            viewAttributes = View.Scope.ToString()
            Dim spQuery As New SPQuery()
            spQuery.Query = viewFullQuery
            spQuery.ViewAttributes = viewAttributes
            spQuery.ViewXml = viewFullQuery

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' metadataViewCollection is passed empty.
            GetMetadata(list, View, fieldCollectionItem, metadataViewCollection, spQuery)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "WriteListMetadataInformationIntoDB()", _web.Url, list.RootFolder.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the query on the list and writes one row per returned item: seven fixed cells plus one
    ''' cell per internal name in dynamicFields. Each row is inserted immediately and rows are added
    ''' for earlier versions. For the two moderation views of a document library with content
    ''' approval on, the subfolders are also walked.
    ''' </summary>
    Private Sub GetMetadata(ByVal list As SPList, ByVal view As SPView, ByVal dynamicFields As List(Of String), ByVal metadataItems As List(Of String), ByVal spQuery As SPQuery)

        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim listItems As SPListItemCollection = Nothing
            Dim listType As SPBaseType
            listType = Nothing

            listType = list.BaseType

            Dim isEnableModeration As Boolean = list.EnableModeration

            ' Every branch of this chain, Else included, makes the same list.GetItems(spQuery)
            ' call, so the result does not depend on which condition matches; the conditions only
            ' name the view title, query text and scope cases.
            If String.Equals(_content, "Approve/reject Items", StringComparison.InvariantCultureIgnoreCase) And listType = SPBaseType.DocumentLibrary Then
                listItems = list.GetItems(spQuery)

            ElseIf String.Equals(_content, "My submissions", StringComparison.InvariantCultureIgnoreCase) And listType = SPBaseType.DocumentLibrary Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query <> "<View><Query></Query></View>" And spQuery.ViewAttributes = "Recursive" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query <> "<View><Query></Query></View>" And spQuery.ViewAttributes <> "Recursive" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query = "<View><Query></Query></View>" And spQuery.ViewAttributes = "Recursive" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query <> "<View><Query></Query></View>" And spQuery.ViewAttributes = "Default" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query <> "<View><Query></Query></View>" And spQuery.ViewAttributes <> "Default" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query = "<View><Query></Query></View>" And spQuery.ViewAttributes = "" Then
                listItems = list.GetItems(spQuery)

            ElseIf spQuery.Query = "<View><Query></Query></View>" And spQuery.ViewAttributes = "Default" Then
                listItems = list.GetItems(spQuery)
            Else
                listItems = list.GetItems(spQuery)
            End If

            ' The root folder's subfolders, kept for the moderation-view walk after the main loop.
            Dim subFolder As SPFolderCollection = _spList.RootFolder.SubFolders
            Dim listItem As SPListItem = Nothing
            Dim metadataCollection As String = ""
            Dim item As String = ""

            If listItems IsNot Nothing Then

                ' A failure for one item is swallowed by the inner catch, and the loop continues
                ' with the next item.
                For Each listItem In listItems

                    Try

                        ' Returning here leaves the rows already inserted for earlier items in the
                        ' table.
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        Dim datarow As DataRow
                        datarow = _datatable.NewRow()

                        ' Columns 0 to 6 are the fixed jobID, URL and name columns, so the first
                        ' field value goes to index 7.
                        Dim j As Integer = 7
                        For Each item In dynamicFields
                            Try

                                ' The fixed cells are assigned inside the field loop, so they are
                                ' set again with the same values on every field iteration.
                                datarow("Web_URL") = _web.Url
                                datarow("Web_Title") = _web.Title
                                datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                                datarow("List_Name") = _spList.Title
                                datarow("Item_URL") = listItem.Url
                                datarow("Item_Name") = listItem.Name
                                datarow("JobID") = _reportManager.JobID

                                ' GetDisplayNameOfField maps the internal name to the list field's
                                ' title, or "" when it is not found. The item's Fields collection
                                ' is then indexed by that title to learn the field type; an
                                ' unknown title throws and is caught below.
                                Dim metadataItemName As String = GetDisplayNameOfField(item, list)
                                Dim fieldType As SPFieldType = listItem.Fields.Item(metadataItemName).Type
                                Dim field As SPField = listItem.Fields.Item(metadataItemName)
                                Dim check As Integer = 0
                                metadataCollection = ""

                                ' Values are read by internal name. A null value leaves
                                ' metadataCollection empty, so the cell receives an empty string.
                                If listItem(item) IsNot Nothing Then

                                    ' Related-items values, stored in a field whose type is
                                    ' Invalid, are resolved by GetRelatedItemsName into
                                    ' "name(url)" entries and joined with CRLF. For example,
                                    ' entries "A(u1)" and "B(u2)" build "\r\nA(u1)\r\nB(u2)". The
                                    ' leading CRLF is then cut, giving "A(u1)\r\nB(u2)".
                                    If item = "RelatedItems" AndAlso fieldType = SPFieldType.Invalid Then
                                        Dim metadataCollectionList As New List(Of String)
                                        metadataCollection = listItem(item).ToString()
                                        GetRelatedItemsName(_web, metadataCollection, metadataCollectionList)
                                        metadataCollection = String.Empty
                                        For Each metadataCollectionItem As String In metadataCollectionList
                                            metadataCollection = metadataCollection + vbCrLf + metadataCollectionItem
                                        Next
                                        If metadataCollection.StartsWith(";") Then
                                            metadataCollection = metadataCollection.TrimStart(";"c)
                                        End If
                                        If metadataCollection.StartsWith(vbCrLf) Then
                                            metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf(vbCrLf) + 2)
                                        End If
                                    ElseIf (fieldType = SPFieldType.Invalid) Then
                                        ' Other Invalid-type fields use GetFormattedValue, the
                                        ' display text of the value, instead of the raw stored
                                        ' form.
                                        metadataCollection = listItem.GetFormattedValue(item).ToString()
                                    Else
                                        metadataCollection = listItem(item).ToString()
                                    End If
                                End If
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                                check = 1
                                ' Non-empty values first go through type formatting (workflow
                                ' codes, lookups, users, choices, booleans, numbers) and then
                                ' through name-based formatting (file size, image size); the
                                ' second step receives the first step's output.
                                If metadataCollection <> "" Then

                                    metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)

                                    metadataCollection = ColumnBasedValueFormatting(item, metadataCollection, listItem)

                                    If fieldType = SPFieldType.DateTime Then
                                        ' IsValidDateString guards DateTime.Parse, so text that
                                        ' does not parse is written unchanged instead of throwing.
                                        If IsValidDateString(metadataCollection) Then

                                            Dim newdt As DateTime = DateTime.Parse(metadataCollection)

                                            newdt.ToLocalTime()

                                            ' ToString renders in the current culture. The cut
                                            ' below keeps the text before the first space, which
                                            ' is the date part of a "<date> <time>" rendering; on
                                            ' this path that happens for any DateTime field
                                            ' containing a space, whatever its Format attribute.
                                            metadataCollection = newdt.ToString()
                                            Dim senderSchemaXml As New XmlDocument()
                                            senderSchemaXml.LoadXml(field.SchemaXml)
                                            Dim SenderXml As New XmlDocument()
                                            SenderXml.LoadXml(senderSchemaXml.InnerXml)

                                            check = 2

                                            If metadataCollection.Contains(" ") Then
                                                metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                            End If

                                            check = 3
                                        End If
                                    End If

                                    ' In VB, And binds tighter than Or, so this is four paired
                                    ' tests. An empty "<div></div>" counts as blank for Body,
                                    ' BodyAndMore, and any Note or Text field.
                                    If metadataCollection = "<div></div>" And item = "Body" Or metadataCollection = "<div></div>" And item = "BodyAndMore" Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Note Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Text Then
                                        metadataCollection = String.Empty
                                    End If

                                End If

                                ' Position j ties this value to the column declared for the same
                                ' field; the counter advances after the write.
                                datarow(j) = metadataCollection
                                j = j + 1

                                metadataCollection = ""

                            Catch ex As Exception
                            End Try

                        Next

                        ' Add followed by Update sends the single new row as an INSERT. Clearing
                        ' afterwards keeps the buffer at one row, so the next Update inserts only
                        ' the next item.
                        _datatable.Rows.Add(datarow)
                        If datarow IsNot Nothing Then
                            datarow = Nothing
                        End If

                        _dataadapter.Update(_datatable)
                        _datatable.Rows.Clear()
                        ' Recreates the adapter's SELECT over the same job table and connection.
                        _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
                        _dataadapter.SelectCommand.Connection = _conn


                        ' Versions lists the newest version first. GetVersionHistoryDetails skips
                        ' that first entry, which the row just written already covers, and adds a
                        ' row for each older one.
                        Dim listVersions As SPListItemVersionCollection = listItem.Versions
                        If listVersions IsNot Nothing Then
                            If listVersions.Count() > 0 Then
                                GetVersionHistoryDetails(listVersions, listItem, dynamicFields, list)
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                Next

                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    Return
                End If


                ' Applies only to document libraries with content approval and the "Approve/reject
                ' Items" or "My submissions" view. SPFolderCollection.Folder is the collection's
                ' parent, so subFolder.Folder.SubFolders is the root folder's subfolders, each
                ' walked with the same query.
                If listType = SPBaseType.DocumentLibrary Then
                    If isEnableModeration Then
                        If _content = "Approve/reject Items" Then
                            If subFolder.Folder.SubFolders.Count > 0 Then
                                SubFoldersInViews(subFolder.Folder.SubFolders, spQuery, list, dynamicFields)
                            End If
                        End If
                        If _content = "My submissions" Then
                            If subFolder.Folder.SubFolders.Count > 0 Then
                                SubFoldersInViews(subFolder.Folder.SubFolders, spQuery, list, dynamicFields)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logged with the web and list root folder URLs; the exception is not rethrown.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetMetadata()", "", _web.Url, list.RootFolder.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

    End Sub

    '****************************VIEW METADATA COLLECTION END***********************************************

    Private Sub GetRelatedItemsName(ByVal selectedweb As SPWeb, ByVal val As String, ByRef valueList As List(Of String))
        ' Parses a related-items value into "name(url)" strings added to valueList. Brackets are
        ' removed and the text is split at "}", one piece per entry. Within a piece, the text
        ' after the first ':' of the first, second and third comma-separated parts is taken as
        ' item id, web id and list id, with quotes removed. For example, {"a":7,"b":null,"c":"x"}
        ' gives item "7", web "null" and list "x".
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            val = val.Replace("[", "")
            val = val.Replace("]", "")
            Dim relatedItemsNamesSplit As String() = val.Split(New String() {"}"}, StringSplitOptions.RemoveEmptyEntries)
            For split As Integer = 0 To relatedItemsNamesSplit.Count() - 1
                ' Every piece after the first starts with the comma that separated the entries, so
                ' it is trimmed and the comma split below begins at the item id part.
                If relatedItemsNamesSplit(split).StartsWith(",") Then
                    relatedItemsNamesSplit(split) = relatedItemsNamesSplit(split).TrimStart(","c)
                End If
                Dim relatedItemsNamesCommaSplit As String() = relatedItemsNamesSplit(split).Split(","c)

                Dim webID As String = relatedItemsNamesCommaSplit(1).Substring(relatedItemsNamesCommaSplit(1).IndexOf(":") + 1)
                webID = webID.Replace("""", "")
                Dim listID As String = relatedItemsNamesCommaSplit(2).Substring(relatedItemsNamesCommaSplit(2).IndexOf(":") + 1)
                listID = listID.Replace("""", "")
                Dim itemID As String = relatedItemsNamesCommaSplit(0).Substring(relatedItemsNamesCommaSplit(0).IndexOf(":") + 1)
                itemID = itemID.Replace("""", "")
                ' A web id of "null" means the item is in the list being reported, so it is looked
                ' up in _spList and the URL is built from _web. Otherwise the id is compared with
                ' the root web's id: when equal, the list is read from the root web; when
                ' different, the web is taken from _contentweb.Webs by GUID.
                If Not String.Equals(webID, "null", StringComparison.InvariantCultureIgnoreCase) Then
                    If Not String.Equals(_contentweb.ID.ToString(), webID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim itemName As String = _contentweb.Webs(New Guid(webID)).Lists(New Guid(listID)).GetItemById(Integer.Parse(itemID)).Name
                        Dim itemURL As String = _contentweb.Webs(New Guid(webID)).Url & "/"
                        itemURL = itemURL & _contentweb.Webs(New Guid(webID)).Lists(New Guid(listID)).GetItemById(Integer.Parse(itemID)).Url
                        ' Each entry renders as the item name followed by the web URL, a slash and
                        ' the item's Url in parentheses. For example, name "Spec.docx" with Url
                        ' "Docs/Spec.docx" gives "Spec.docx(<web url>/Docs/Spec.docx)".
                        valueList.Add(itemName & "(" & itemURL & ")")
                    Else
                        Dim itemName As String = _contentweb.Lists(New Guid(listID)).GetItemById(Integer.Parse(itemID)).Name
                        Dim itemURL As String = _contentweb.Url & "/"
                        itemURL = itemURL & _contentweb.Lists(New Guid(listID)).GetItemById(Integer.Parse(itemID)).Url
                        valueList.Add(itemName & "(" & itemURL & ")")
                    End If
                Else

                    Dim itemName As String = _spList.GetItemById(Integer.Parse(itemID)).Name
                    Dim itemURL As String = _web.Url & "/"
                    itemURL = itemURL & _spList.GetItemById(Integer.Parse(itemID)).Url
                    valueList.Add(itemName & "(" & itemURL & ")")
                End If
            Next
        Catch ex As Exception
            ' A malformed entry (fewer than three comma parts, a bad GUID or a non-numeric id)
            ' ends the whole parse here; entries added before it stay in valueList because the
            ' list is shared with the caller.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetRelatedItemsName()", "", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Walks folders recursively, running the same query with its Folder set to each one, and
    ''' writes a row per returned item in the same column layout as GetMetadata. Related items are
    ''' counted rather than resolved, and a failed read for DocIcon becomes "Folder". Version rows
    ''' are added only for items whose ContentType display value equals _content.
    ''' </summary>
    Private Sub SubFoldersInViews(ByVal subFolder As SPFolderCollection, ByVal spquery As SPQuery, ByVal list As SPList, ByVal dynamicFields As List(Of String))
        Dim check As Integer
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            For Each folder As SPFolder In subFolder
                Try

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    ' The shared spquery is pointed at this folder before each query, so a
                    ' recursive call that changes Folder does not affect the next sibling, which
                    ' sets it again.
                    spquery.Folder = folder
                    Dim listItems As SPListItemCollection = _spList.GetItems(spquery)
                    Dim metadataCollection As String = ""
                    Dim listType As SPBaseType
                    listType = _spList.BaseType
                    For Each listItem As SPListItem In listItems
                        Try

                            Dim datarow As DataRow
                            datarow = _datatable.NewRow()

                            Dim j As Integer = 7
                            For Each item As String In dynamicFields
                                Try

                                    datarow("JobID") = _reportManager.JobID
                                    datarow("Web_URL") = _web.Url
                                    datarow("Web_Title") = _web.Title
                                    datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                                    datarow("List_Name") = _spList.Title
                                    datarow("Item_URL") = listItem.Url
                                    datarow("Item_Name") = listItem.Name

                                    Try

                                        Dim metadataItemName As String = GetDisplayNameOfField(item, list)
                                        Dim fieldType As SPFieldType = listItem.Fields.Item(metadataItemName).Type
                                        Dim field As SPField = listItem.Fields.Item(metadataItemName)
                                        metadataCollection = ""
                                        check = 0
                                        ' Related items become a count: the value is split at '}'
                                        ' and one is subtracted for the piece after the last
                                        ' brace. For example, "{x},{y}" splits into "{x", ",{y"
                                        ' and "", giving 2, which is rendered "2 related items".
                                        ' Counts 0 and 1 use the singular "related item".
                                        If item = "RelatedItems" AndAlso fieldType = SPFieldType.Invalid Then
                                            Dim itemValue = listItem.Item(item)
                                            If itemValue.Contains("[") AndAlso itemValue.Contains("]") Then
                                                itemValue = itemValue.TrimStart("[, ")
                                                itemValue = itemValue.TrimEnd("], ")
                                            End If
                                            Dim rCount As Integer = 0
                                            Dim relatedItemsArray As String() = Nothing
                                            metadataCollection = itemValue.ToString()
                                            If Not String.IsNullOrEmpty(metadataCollection) Then
                                                If metadataCollection.Contains("}") Then
                                                    relatedItemsArray = metadataCollection.Split(New [Char]() {"}"c})
                                                    If relatedItemsArray.Count <= 0 Then
                                                        rCount = 0
                                                    Else
                                                        rCount = relatedItemsArray.Count - 1
                                                    End If
                                                End If
                                            Else
                                                rCount = 0
                                            End If
                                            metadataCollection = IIf(rCount <= 1, rCount.ToString() & " related item", rCount.ToString() & " related items")
                                        Else
                                            ' Other fields use the raw stored value. A null value
                                            ' throws, and the catch below writes an empty cell, or
                                            ' "Folder" for DocIcon.
                                            metadataCollection = listItem(item).ToString()
                                        End If

                                        check = 1
                                        If metadataCollection <> "" Then
                                            metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)
                                            metadataCollection = ColumnBasedValueFormatting(item, metadataCollection, listItem)
                                            If fieldType = SPFieldType.DateTime Then
                                                ' There is no IsValidDateString guard here, so text
                                                ' that does not parse throws, and the catch below
                                                ' writes an empty cell.
                                                Dim dt As DateTime = DateTime.Parse(metadataCollection)
                                                dt.ToLocalTime()
                                                metadataCollection = dt.ToString()
                                                Dim senderSchemaXml As New XmlDocument()
                                                senderSchemaXml.LoadXml(field.SchemaXml)
                                                Dim SenderXml As New XmlDocument()
                                                SenderXml.LoadXml(senderSchemaXml.InnerXml)

                                                check = 2
                                                Try
                                                    ' The field schema's Format attribute decides the
                                                    ' cut: "DateOnly" keeps the text before the first
                                                    ' space. A schema without Format throws on the
                                                    ' attribute access, and the value is kept as is.
                                                    If SenderXml("Field").Attributes("Format").InnerText <> "" Then
                                                        Dim format As String = ""
                                                        Try
                                                            format = SenderXml("Field").Attributes("Format").InnerText
                                                            Select Case format
                                                                Case "DateOnly"
                                                                    If metadataCollection.Contains(" ") Then
                                                                        metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                                                    End If
                                                                Case Else
                                                                    metadataCollection = metadataCollection
                                                            End Select
                                                            format = ""
                                                        Catch ext As Exception
                                                            metadataCollection = metadataCollection
                                                        End Try
                                                    End If

                                                Catch ex As Exception
                                                    metadataCollection = metadataCollection
                                                End Try
                                                check = 3
                                            End If
                                        End If
                                        ' An empty DocIcon cell falls back to the item's content
                                        ' type name.
                                        If metadataCollection = "" And item = "DocIcon" Then
                                            metadataCollection = listItem.ContentType.Name
                                        End If
                                    Catch ex As Exception
                                        If item = "DocIcon" Then
                                            metadataCollection = "Folder"
                                        Else
                                            metadataCollection = ""
                                        End If
                                        Select Case check
                                            Case 0
                                                If Err.Number = 91 Then
                                                    metadataCollection = metadataCollection
                                                End If
                                            Case 2
                                                If Err.Number = 91 Then
                                                    metadataCollection = metadataCollection
                                                End If
                                        End Select
                                    End Try
                                    datarow(j) = metadataCollection

                                    j = j + 1
                                    metadataCollection = ""
                                Catch ex As Exception

                                End Try
                            Next

                            _datatable.Rows.Add(datarow)
                            If datarow IsNot Nothing Then
                                datarow = Nothing
                            End If

                            ' The buffer is not cleared here. Rows already sent are marked
                            ' unchanged by Update and are not inserted again, so _datatable grows
                            ' with each item of the walk.
                            _dataadapter.Update(_datatable)

                            Dim listVersions As SPListItemVersionCollection = listItem.Versions
                            If listItem.GetFormattedValue("ContentType") = _content Then
                                If listVersions IsNot Nothing Then
                                    If listVersions.Count() > 0 Then
                                        GetVersionHistoryDetails(listVersions, listItem, dynamicFields, list)
                                    End If
                                End If
                            End If

                        Catch t As Exception

                        End Try
                    Next

                    ' Recurses depth-first into nested folders with the same query object.
                    If folder.SubFolders.Count <> 0 Then
                        SubFoldersInViews(folder.SubFolders, spquery, _spList, dynamicFields)
                    End If

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "SubFoldersInViews()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    '****************************DOCUMENT LIBRARY CONTENT TYPE METADATA COLLECTION START********************************************

    Private Sub subFoldersInViews1(ByVal subFolder As SPFolderCollection, ByVal spquery As SPQuery, ByVal list As SPList, ByVal dynamicFields As List(Of String))
        ' Same folder walk as SubFoldersInViews, used by the content-type path. Only items whose
        ' ContentType display value equals _content receive cells, are inserted and get version
        ' rows. Field failures are logged with marker "1" and item failures with "2".
        Dim check As Integer
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            For Each folder As SPFolder In subFolder
                Try

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    spquery.Folder = folder
                    Dim listItems As SPListItemCollection = _spList.GetItems(spquery)
                    Dim metadataCollection As String = ""
                    Dim listType As SPBaseType
                    listType = _spList.BaseType

                    For Each listItem As SPListItem In listItems
                        Try

                            Dim datarow As DataRow
                            datarow = _datatable.NewRow()

                            Dim j As Integer = 7

                            For Each item As String In dynamicFields
                                Try

                                    ' The content type test sits inside the field loop, so a
                                    ' non-matching item gets no cells and j stays at 7.
                                    If String.Equals(listItem.GetFormattedValue("ContentType"), _content, StringComparison.InvariantCultureIgnoreCase) Then
                                        datarow("JobID") = _reportManager.JobID
                                        datarow("Web_URL") = _web.Url
                                        datarow("Web_Title") = _web.Title
                                        datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                                        datarow("List_Name") = _spList.Title
                                        datarow("Item_URL") = listItem.Url
                                        datarow("Item_Name") = listItem.Name

                                        Try

                                            Dim metadataItemName As String = GetDisplayNameOfField(item, list)
                                            Dim fieldType As SPFieldType = listItem.Fields.Item(metadataItemName).Type
                                            Dim field As SPField = listItem.Fields.Item(metadataItemName)
                                            metadataCollection = ""
                                            check = 0
                                            If item = "RelatedItems" AndAlso fieldType = SPFieldType.Invalid Then
                                                Dim itemValue = listItem.Item(item)
                                                If itemValue.Contains("[") AndAlso itemValue.Contains("]") Then
                                                    itemValue = itemValue.TrimStart("[, ")
                                                    itemValue = itemValue.TrimEnd("], ")
                                                End If
                                                Dim rCount As Integer = 0
                                                Dim relatedItemsArray As String() = Nothing
                                                metadataCollection = itemValue.ToString()
                                                If Not String.IsNullOrEmpty(metadataCollection) Then
                                                    If metadataCollection.Contains("}") Then
                                                        relatedItemsArray = metadataCollection.Split(New [Char]() {"}"c})
                                                        If relatedItemsArray.Count <= 0 Then
                                                            rCount = 0
                                                        Else
                                                            rCount = relatedItemsArray.Count - 1
                                                        End If
                                                    End If
                                                Else
                                                    rCount = 0
                                                End If
                                                metadataCollection = IIf(rCount <= 1, rCount.ToString() & " related item", rCount.ToString() & " related items")
                                            Else
                                                metadataCollection = listItem(item).ToString()

                                            End If

                                            check = 1
                                            If metadataCollection <> "" Then
                                                metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)
                                                metadataCollection = ColumnBasedValueFormatting(item, metadataCollection, listItem)
                                                If fieldType = SPFieldType.DateTime Then
                                                    ' On this path the parsed date is only re-rendered
                                                    ' in the current culture, with no time zone
                                                    ' conversion, and is then trimmed according to the
                                                    ' field's Format.
                                                    Dim dt As DateTime = DateTime.Parse(metadataCollection)
                                                    metadataCollection = dt.ToString()
                                                    Dim senderSchemaXML As New XmlDocument()
                                                    senderSchemaXML.LoadXml(listItem.Fields.Item(metadataItemName).SchemaXml)
                                                    Dim SenderXml As New XmlDocument()
                                                    SenderXml.LoadXml(senderSchemaXML.InnerXml)

                                                    check = 2
                                                    Try
                                                        If SenderXml("Field").Attributes("Format").InnerText <> "" Then
                                                            Dim format As String = ""
                                                            Try
                                                                format = SenderXml("Field").Attributes("Format").InnerText
                                                                Select Case format
                                                                    Case "DateOnly"
                                                                        If metadataCollection.Contains(" ") Then
                                                                            metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                                                        End If
                                                                    Case Else
                                                                        metadataCollection = metadataCollection
                                                                End Select
                                                                format = ""
                                                            Catch ext As Exception
                                                                metadataCollection = metadataCollection
                                                            End Try
                                                        End If

                                                    Catch ex As Exception
                                                        metadataCollection = metadataCollection
                                                    End Try
                                                    check = 3
                                                End If
                                            End If

                                            If metadataCollection = "" And item = "DocIcon" Then
                                                metadataCollection = listItem.ContentType.Name
                                            End If
                                        Catch ex As Exception
                                            If item = "DocIcon" Then
                                                metadataCollection = "Folder"
                                            Else
                                                metadataCollection = ""
                                            End If
                                            Select Case check
                                                Case 0
                                                    If Err.Number = 91 Then
                                                        metadataCollection = metadataCollection
                                                    End If
                                                Case 2
                                                    If Err.Number = 91 Then
                                                        metadataCollection = metadataCollection
                                                    End If
                                            End Select
                                        End Try
                                        datarow(j) = metadataCollection

                                        j = j + 1
                                        metadataCollection = ""

                                    End If
                                Catch ex As Exception
                                    'Code to handle the exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "subFoldersInViews1()", "1", ex.Message)
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                End Try
                            Next

                            ' Only matching items are added and inserted; the row object built for
                            ' any other item is discarded.
                            If listItem.GetFormattedValue("ContentType") = _content Then

                                _datatable.Rows.Add(datarow)
                                If datarow IsNot Nothing Then
                                    datarow = Nothing
                                End If

                                _dataadapter.Update(_datatable)
                                _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
                                _dataadapter.SelectCommand.Connection = _conn

                            End If

                            Dim listVersions As SPListItemVersionCollection = listItem.Versions
                            If String.Equals(listItem.GetFormattedValue("ContentType"), _content, StringComparison.InvariantCultureIgnoreCase) Then
                                If listVersions IsNot Nothing Then
                                    If listVersions.Count() > 0 Then
                                        GetVersionHistoryDetails(listVersions, listItem, dynamicFields, list)
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "subFoldersInViews1()", "2", ex.Message)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)

                        End Try

                    Next

                    ' Recurses depth-first into nested folders.
                    If folder.SubFolders.Count <> 0 Then
                        subFoldersInViews1(folder.SubFolders, spquery, _spList, dynamicFields)
                    End If

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "subFoldersInViews1()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    '****************************DOCUMENT LIBRARY CONTENT TYPE METADATA COLLECTION END********************************************

    Private Function TypeRelatedValuesFormatting(ByVal item As String, ByVal metadataCollection As String, ByVal fieldType As SPFieldType, ByVal field As SPField, Optional listItem As SPListItem = Nothing) As String
        ' Returns "" when cancellation is requested, so callers write an empty cell. Otherwise it
        ' converts a raw stored value into display text according to the field type. Types not
        ' listed below, and values a branch does not recognise, come back unchanged.
        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return ""
        Select Case (fieldType)
            ' WorkflowStatus values are numeric codes mapped to labels; a code outside the list,
            ' such as 8, is returned as its digit text.
            Case Microsoft.SharePoint.SPFieldType.WorkflowStatus

                Select Case metadataCollection
                    Case CStr(0)
                        metadataCollection = "Not Started"
                    Case CStr(1)
                        metadataCollection = "Failed on Start"
                    Case CStr(2)
                        metadataCollection = "In Progress"
                    Case CStr(3)
                        metadataCollection = "Error Occurred"
                    Case CStr(4)
                        metadataCollection = "Canceled"
                    Case CStr(5)
                        metadataCollection = "Completed"
                    Case CStr(6)
                        metadataCollection = "Failed on Start (retrying)"
                    Case CStr(7)
                        metadataCollection = "Error Occurred (retrying)"
                    Case CStr(15)
                        metadataCollection = "Canceled"
                    Case CStr(16)
                        metadataCollection = "Approved"
                    Case CStr(17)
                        metadataCollection = "Rejected"
                    Case Else
                        metadataCollection = metadataCollection
                End Select
            Case Microsoft.SharePoint.SPFieldType.Lookup

                Try

                    ' Collects the positions of '#'. With several, the loop walks them and keeps
                    ' the text before the next ';' on even steps, stopping one short of the last
                    ' '#', whose tail is appended afterwards. Trace: "1;#Alpha;#2;#Beta" has '#'
                    ' at 2, 9 and 12. Step 0 keeps "Alpha", step 1 reads "2" and skips it, and
                    ' step 2 exits. The tail "Beta" then gives "Alpha; Beta".
                    Dim indexes As New List(Of Integer)
                    For cur As Integer = 0 To metadataCollection.Length - 1
                        If metadataCollection.ElementAt(cur).ToString() = "#" Then
                            indexes.Add(cur)
                        End If
                    Next

                    If indexes.Count > 1 Then
                        Dim finalstring As String = ""
                        Dim semicolonstring As String = ""
                        semicolonstring = metadataCollection
                        For cur As Integer = 0 To indexes.Count
                            If cur = indexes.Count - 1 Then
                                Exit For
                            End If
                            semicolonstring = semicolonstring.Substring(semicolonstring.IndexOf("#") + 1)
                            Dim tempString As String = semicolonstring
                            semicolonstring = semicolonstring.Substring(0, semicolonstring.IndexOf(";"))

                            If cur Mod 2 = 0 Then
                                finalstring = finalstring & semicolonstring & "; "
                            End If

                            semicolonstring = tempString
                        Next

                        metadataCollection = metadataCollection.Substring((metadataCollection.LastIndexOf("#") + 1))
                        metadataCollection = finalstring + metadataCollection
                    Else
                        ' With a single '#', as in "3;#Gamma", the text after it is kept: "Gamma".
                        ' With no '#', IndexOf gives -1, so Substring(0) keeps the whole text.
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    End If

                    ' A value still marked "datetime" is read after its '#', converted to the web's
                    ' regional time zone and written in invariant culture. The other branches strip a
                    ' remaining "id;#" or ",#" part.
                    If metadataCollection.Contains("datetime") Then
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                        Dim datetimeValue As DateTime = DateTime.Parse(metadataCollection)
                        datetimeValue = field.ParentList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(datetimeValue)
                        metadataCollection = datetimeValue.ToString(CultureInfo.InvariantCulture)
                    ElseIf metadataCollection.Contains(";#") Then
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    ElseIf metadataCollection.Contains(",#") Then
                        metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(","))
                    ElseIf metadataCollection.Contains("#") Then
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    End If
                Catch t As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "TypeRelatedValuesFormatting() - Type.LookuP", t.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", t.Message)
                End Try
            Case Microsoft.SharePoint.SPFieldType.Invalid

                Try

                    ' Invalid-type values keep the text before each '|'. Trace: "A|id1;B|id2" has
                    ' '|' at 1 and 7. Step 0 adds "A", jumps past the first ';' and adds "B", and
                    ' step 1 exits. Dropping the final "; " gives "A; B". A value with a single
                    ' '|', such as "A|id1", keeps "A".
                    Dim indexes As New List(Of Integer)
                    For cur As Integer = 0 To metadataCollection.Length - 1
                        If metadataCollection.ElementAt(cur).ToString() = "|" Then
                            indexes.Add(cur)
                        End If
                    Next

                    If indexes.Count > 1 Then
                        Dim finalstring As String = ""
                        Dim semicolonstring As String = ""
                        semicolonstring = metadataCollection
                        For cur As Integer = 0 To indexes.Count
                            If cur = indexes.Count - 1 Then
                                Exit For
                            End If

                            If cur = 0 Then
                                finalstring = finalstring & semicolonstring.Substring(0, semicolonstring.IndexOf("|")) & "; "
                            End If

                            semicolonstring = semicolonstring.Substring(semicolonstring.IndexOf(";") + 1)
                            Dim tempString As String = semicolonstring
                            semicolonstring = semicolonstring.Substring(0, semicolonstring.IndexOf("|"))
                            finalstring = finalstring & semicolonstring & "; "

                            semicolonstring = tempString
                        Next

                        metadataCollection = finalstring.Substring(0, (finalstring.Length - 2))
                    ElseIf metadataCollection.Contains("|") Then
                        metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf("|"))
                    End If
                Catch t As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "TypeRelatedValuesFormatting() - Type.Invalid()", t.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", t.Message)
                End Try
            Case Microsoft.SharePoint.SPFieldType.AllDayEvent

                ' Boolean flags arrive as "True" or "False" text and are shown as Yes or No;
                ' Recurrence below does the same, and any other text passes through.
                If String.Equals(metadataCollection, "True") Then
                    metadataCollection = "Yes"
                ElseIf String.Equals(metadataCollection, "False") Then
                    metadataCollection = "No"
                End If
            ' "True" becomes "Yes - " followed by the attachment file names joined by "; ", for
            ' example "Yes - a.txt; b.pdf"; with an empty collection it becomes just "Yes". The
            ' names come from listItem, which on the version path is the current item.
            Case Microsoft.SharePoint.SPFieldType.Attachments
                If String.Equals(metadataCollection, "True") Then
                    metadataCollection = ""

                    Dim spAttachments As SPAttachmentCollection = listItem.Attachments
                    Dim i As Integer
                    For i = 0 To spAttachments.Count - 1
                        metadataCollection = metadataCollection & spAttachments(i) & "; "
                    Next
                    If metadataCollection.EndsWith("; ") Then
                        metadataCollection = metadataCollection.TrimEnd(" "c)
                        metadataCollection = metadataCollection.TrimEnd(";"c)
                    End If
                    If metadataCollection = "" Then
                        metadataCollection = "Yes"
                    Else
                        metadataCollection = "Yes - " & metadataCollection
                    End If
                ElseIf String.Equals(metadataCollection, "False") Then
                    metadataCollection = "No"
                End If
            Case Microsoft.SharePoint.SPFieldType.Computed

                ' Rich text wrapped in a <div> is parsed as XML and reduced to its text. Markup
                ' that is not well-formed XML, such as an unclosed <br>, fails to load, and the
                ' raw text is kept. Note and Text below do the same.
                If metadataCollection.Contains("<div") Then
                    Dim xdMetadataCollection As New Xml.XmlDocument
                    Try
                        xdMetadataCollection.LoadXml(metadataCollection)
                        metadataCollection = xdMetadataCollection.InnerText
                    Catch ex As Exception
                        metadataCollection = metadataCollection
                    End Try
                End If
            Case Microsoft.SharePoint.SPFieldType.Note

                If metadataCollection.Contains("<div") Then
                    Dim xdMetadataCollection As New Xml.XmlDocument
                    Try
                        xdMetadataCollection.LoadXml(metadataCollection)
                        metadataCollection = xdMetadataCollection.InnerText
                    Catch ex As Exception
                        metadataCollection = metadataCollection
                    End Try
                Else

                    metadataCollection = metadataCollection
                End If
            Case Microsoft.SharePoint.SPFieldType.Text

                If metadataCollection.Contains("<div") Then
                    Dim xdMetadataCollection As New Xml.XmlDocument
                    Try
                        xdMetadataCollection.LoadXml(metadataCollection)
                        metadataCollection = xdMetadataCollection.InnerText
                    Catch ex As Exception
                        metadataCollection = metadataCollection
                    End Try
                Else

                    metadataCollection = metadataCollection
                End If
            Case Microsoft.SharePoint.SPFieldType.User

                ' User values follow the same walk as lookups: "5;#User A;#9;#User B" gives "User
                ' A; User B". A single "5;#User A" gives "User A", because the loop exits at once
                ' and the tail after the last '#' is used. Text with no '#' is returned unchanged.
                Dim indexes As New List(Of Integer)
                Try

                    For cur As Integer = 0 To metadataCollection.Length - 1
                        If metadataCollection.ElementAt(cur).ToString() = "#" Then
                            indexes.Add(cur)
                        End If
                    Next

                    If indexes.Count <> 0 Then

                        Dim finalstring As String = ""
                        Dim semicolonstring As String = ""
                        semicolonstring = metadataCollection

                        For cur As Integer = 0 To indexes.Count

                            If cur = indexes.Count - 1 Then
                                Exit For
                            End If

                            semicolonstring = semicolonstring.Substring(semicolonstring.IndexOf("#") + 1)
                            Dim tempString As String = semicolonstring
                            semicolonstring = semicolonstring.Substring(0, semicolonstring.IndexOf(";"))

                            If cur Mod 2 = 0 Then
                                finalstring = finalstring & semicolonstring & "; "
                            End If

                            semicolonstring = tempString
                        Next

                        metadataCollection = metadataCollection.Substring((metadataCollection.LastIndexOf("#") + 1))
                        metadataCollection = finalstring + metadataCollection
                    ElseIf metadataCollection.Contains(";#") Then
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    ElseIf metadataCollection.Contains(",#") Then
                        metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(","))
                    End If
                Catch t As Exception
                    ' If the walk fails, for example on "a#b#c" where no ';' follows a '#', text
                    ' containing ";#" falls back to everything after the last '#'. Otherwise the
                    ' error is logged and the raw text is kept.
                    If metadataCollection.Contains(";#") Then
                        metadataCollection = metadataCollection.Substring(metadataCollection.LastIndexOf("#") + 1)
                    Else
                        metadataCollection = metadataCollection
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "TypeRelatedValuesFormatting() - Type.User()", t.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", t.Message)
                    End If
                End Try
            Case Microsoft.SharePoint.SPFieldType.Calculated
                ' Calculated values carry a type prefix, which is dropped: "float;#3.5" gives
                ' "3.5". Date results are converted to the web's time zone and written in invariant
                ' culture.
                If metadataCollection.Contains("datetime") Then
                    metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    Dim newdt As DateTime = DateTime.Parse(metadataCollection)
                    newdt = field.ParentList.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(newdt)
                    metadataCollection = newdt.ToString(CultureInfo.InvariantCulture)
                ElseIf metadataCollection.Contains("#") Then
                    metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                End If
            Case Microsoft.SharePoint.SPFieldType.MultiChoice
                ' Multi-choice text is split at '#' and the parts are joined with ", ", then cut
                ' at the last comma. Trace: ";#A;#B;#" has '#' at 1, 4 and 7. Steps 0 and 1 add
                ' "A, " and "B, ", step 2 exits, and the cut gives "A, B". A value with one '#'
                ' keeps the text after it.
                Dim indexes As New List(Of Integer)
                Try

                    For cur As Integer = 0 To metadataCollection.Length - 1
                        If metadataCollection.ElementAt(cur).ToString() = "#" Then
                            indexes.Add(cur)
                        End If
                    Next

                    If indexes.Count > 1 Then
                        Dim finalstring As String = ""
                        Dim semicolonstring As String = ""
                        semicolonstring = metadataCollection
                        For cur As Integer = 0 To indexes.Count
                            If cur = indexes.Count - 1 Then
                                Exit For
                            End If

                            semicolonstring = semicolonstring.Substring(semicolonstring.IndexOf("#") + 1)
                            Dim tempString As String = semicolonstring
                            semicolonstring = semicolonstring.Substring(0, semicolonstring.IndexOf(";"))
                            finalstring = finalstring & semicolonstring & ", "
                            semicolonstring = tempString
                        Next

                        metadataCollection = finalstring.Substring(0, finalstring.LastIndexOf(","))

                    Else
                        metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf("#") + 1)
                    End If

                Catch t As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "TypeRelatedValuesFormatting() - Type.MulitChoice()", t.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", t.Message)
                End Try
            Case Microsoft.SharePoint.SPFieldType.Number

                ' Percentage display is read from the field schema. With Percentage="TRUE" and no
                ' '%' already present, the value is multiplied by 100 and suffixed, so "0.25"
                ' becomes "25 %". The multiplication uses late-bound string-to-number conversion.
                ' A value that does not convert raises error 13 (type mismatch), which is not
                ' logged, and the text is kept.
                Dim senderSchemaXml As New XmlDocument()
                Try
                    senderSchemaXml.LoadXml(field.SchemaXml)
                    Dim percentageAttributeValue As String = ""

                    If Not metadataCollection.Contains("%") Then
                        If senderSchemaXml.InnerXml.Contains("Percentage") Then
                            percentageAttributeValue = senderSchemaXml.DocumentElement.GetAttribute("Percentage")
                        End If
                        If percentageAttributeValue = "TRUE" Then
                            metadataCollection = metadataCollection * 100
                            metadataCollection = metadataCollection.ToString()
                            metadataCollection = metadataCollection & " %"
                        End If
                    End If
                Catch ex As Exception
                    metadataCollection = metadataCollection
                    If Err.Number <> 13 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "TypeRelatedValuesFormatting() - Type.Number", ex.Message)
                    End If
                End Try
            Case Microsoft.SharePoint.SPFieldType.CrossProjectLink

                ' "True" and "1" become Yes; "False" and "0" become No.
                If String.Equals(metadataCollection, "True") Then
                    metadataCollection = "Yes"
                ElseIf metadataCollection = "False" Then
                    metadataCollection = "No"
                ElseIf String.Equals(metadataCollection, "0") Then
                    metadataCollection = "No"
                ElseIf String.Equals(metadataCollection, "1") Then
                    metadataCollection = "Yes"
                End If
            Case Microsoft.SharePoint.SPFieldType.Recurrence

                If String.Equals(metadataCollection, "True") Then
                    metadataCollection = "Yes"
                ElseIf String.Equals(metadataCollection, "False") Then
                    metadataCollection = "No"
                End If
            Case Microsoft.SharePoint.SPFieldType.ModStat

                ' Moderation status codes 0 to 4 map to labels; any other text is kept.
                If String.Equals(metadataCollection, "0") Then
                    metadataCollection = "Approved"
                ElseIf String.Equals(metadataCollection, "1") Then
                    metadataCollection = "Rejected"
                ElseIf String.Equals(metadataCollection, "2") Then
                    metadataCollection = "Pending"
                ElseIf String.Equals(metadataCollection, "3") Then
                    metadataCollection = "Draft"
                ElseIf String.Equals(metadataCollection, "4") Then
                    metadataCollection = "Scheduled"
                End If
        End Select

        Return metadataCollection
    End Function

    Private Function ColumnBasedValueFormatting(ByVal item As String, ByVal metadataCollection As String, Optional ByVal listItem As SPListItem = Nothing) As String
        ' Applies formatting tied to a column's internal name rather than its type; names not
        ' listed pass through. Returns "" on cancellation, and on any error it logs the error and
        ' returns the value as received.
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return ""

            Select Case item
                Case "FileSizeDisplay", "File_x0020_Size"
                    ' Converts bytes to whole kilobytes. The quotient is rounded by CInt (to even
                    ' on .5), and a positive size that rounds to 0 is shown as 1. Examples: 1500
                    ' gives 1.46, shown as "1 KB"; 300 gives "1 KB"; 0 gives "0 KB". A value
                    ' outside Integer range makes Parse throw, and the text is returned without "
                    ' KB".
                    Dim fileSizeInBytes As Integer = Integer.Parse(metadataCollection)
                    If fileSizeInBytes > 0 Then
                        fileSizeInBytes = CInt((CDbl(fileSizeInBytes) / CDbl(1024)))
                        metadataCollection = fileSizeInBytes.ToString()
                        metadataCollection = String.Format(metadataCollection, "#00.0")
                        If metadataCollection = "0" Then
                            metadataCollection = "1"
                        End If

                    Else
                        metadataCollection = CStr(0)
                    End If
                    metadataCollection = metadataCollection & " KB"
                ' ImageSize is shown as "<value> x <ImageHeight>". It needs listItem; when the
                ' caller passes none, the Nothing reference throws, and the catch logs it and
                ' keeps the value.
                Case "ImageSize"
                    Dim width As String = listItem("ImageHeight").ToString()
                    metadataCollection = metadataCollection & " x " & width
            End Select

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "ColumnBasedValueFormatting()", item, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

        Return metadataCollection

    End Function

    ''' <summary>
    ''' Scans the list's fields for an exact, case-sensitive internal name; the last match's title
    ''' wins. Returns "" when nothing matches or the scan fails. Unlike GetFieldDisplayName, there
    ''' is no fallback to the internal name. Callers index item fields by this title, so an empty
    ''' result makes that lookup throw.
    ''' </summary>
    Public Shared Function GetDisplayNameOfField(ByVal internalname As String, ByVal list As SPList) As String
        Dim fieldDisplayName As String = ""
        Try

            Dim myFields As Microsoft.SharePoint.SPFieldCollection = list.Fields

            For Each field As SPField In myFields
                If (field.InternalName = internalname) Then
                    fieldDisplayName = field.Title
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetDisplayNameOfField()", internalname, ex.Message)
        End Try
        Return fieldDisplayName
    End Function
    ''' <summary>
    ''' Reverse lookup from title to internal name: the last field with that exact title wins, and
    ''' "" is returned when none matches.
    ''' </summary>
    Public Shared Function GetInterNameOfField(ByVal diplayname As String, ByVal list As SPList) As String
        Dim fieldInterName As String = ""
        Try

            Dim myFields As Microsoft.SharePoint.SPFieldCollection = list.Fields

            For Each field As SPField In myFields
                If (field.Title = diplayname) Then
                    fieldInterName = field.InternalName
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetInterNameOfField()", diplayname, ex.Message)
        End Try
        Return fieldInterName
    End Function


    ''' <summary>
    ''' Writes one row per earlier version of an item. The first entry of listVersions, the current
    ''' version already written by the caller, only advances count: the field loop exits at once and
    ''' no row is added. For later entries the fixed cells are set with Item_Name blank, and each
    ''' name in metadataItems fills the next column from 7 with that version's value.
    ''' </summary>
    Private Sub GetVersionHistoryDetails(ByVal listVersions As SPListItemVersionCollection, ByVal listItem As SPListItem, ByVal metadataItems As List(Of String), ByVal list As SPList)

        Try

            Dim count As Integer = 0
            Dim metadataCollection As String = ""
            Dim check As Integer = 0
            For Each listVersion As SPListItemVersion In listVersions
                Try

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    Dim datarow As DataRow = _datatable.NewRow()
                    Dim s = listVersion.Fields
                    Dim c As Integer = 7
                    For Each item As String In metadataItems
                        Try

                            datarow("Web_URL") = _web.Url
                            datarow("Web_Title") = _web.Title
                            datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                            datarow("List_Name") = _spList.Title
                            datarow("Item_URL") = listItem.Url
                            datarow("Item_Name") = ""
                            datarow("JobID") = _reportManager.JobID

                            If count = 0 Then
                                Exit For
                            Else

                                ' LinkFilename23 gets no value but still uses up its column,
                                ' because c advances at the bottom of the loop.
                                If item <> "LinkFilename23" Then
                                    ' Created and Author come from the version object itself
                                    ' rather than from its field values.
                                    If item = "Created" Then
                                        datarow(c) = listVersion.Created
                                    ElseIf item = "Author" Then
                                        datarow(c) = listVersion.CreatedBy.LookupValue
                                    ElseIf item = "Editor" Then
                                        ' Editor text is cut to the part after the first '#' and
                                        ' before the next ',', then after any further '#'. For
                                        ' example, "x#y,z" gives "y". Text without a ',' throws,
                                        ' and the field-level catch leaves the cell unset.
                                        Dim result As String = listVersion(item).ToString()
                                        result = result.Substring(result.IndexOf("#") + 1)
                                        result = result.Substring(0, result.IndexOf(","))
                                        datarow(c) = result.Substring(result.IndexOf("#") + 1)
                                    Else
                                        Dim metadataItemName As String = GetDisplayNameOfField(item, list)
                                        Dim fieldType As SPFieldType = listVersion.Fields.Item(metadataItemName).Type
                                        Dim field As SPField = listVersion.Fields.Item(metadataItemName)
                                        check = 0
                                        Dim versions As SPFileVersionCollection = listVersion.ListItem.File?.Versions()

                                        ' Check-in comments and sizes belong to file versions, so
                                        ' the file version with the same label is looked up. For
                                        ' an item without a file, File is Nothing, the lookup
                                        ' throws, and the cell is left empty.
                                        If item = "_CheckinComment" Then
                                            Try
                                                Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()
                                                For Each version As SPFileVersion In versioncollection
                                                    If version.VersionLabel = listVersion.VersionLabel Then
                                                        metadataCollection = version.CheckInComment
                                                    End If
                                                Next

                                            Catch ext As Exception
                                                metadataCollection = ""
                                            End Try

                                        ElseIf item = "FileSizeDisplay" Or item = "File_x0020_Size" Then
                                            Try
                                                Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()

                                                For Each version As SPFileVersion In versioncollection
                                                    If version.VersionLabel = listVersion.VersionLabel Then
                                                        metadataCollection = version.Size.ToString()
                                                    End If
                                                Next

                                            Catch ext As Exception
                                                metadataCollection = ""
                                            End Try

                                        ElseIf item = "ContentType" Then
                                            Try
                                                ' For non-generic lists, the content type comes from
                                                ' the matching file version's property bag. When
                                                ' vti_sourcecontrolversion equals "V" plus the label
                                                ' (label 2.0 gives "V2.0"), its ContentTypeId is
                                                ' matched against the library's content types.
                                                ' Generic lists read ContentTypeId from the version
                                                ' itself. If no name is found, the item's current
                                                ' ContentType value is used.
                                                If list.BaseType <> SPBaseType.GenericList Then
                                                    Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()

                                                    For Each version As SPFileVersion In versioncollection
                                                        Dim tp As Hashtable = version.Properties
                                                        Dim keyvalues As ICollection = tp.Keys
                                                        Dim key As Object
                                                        Dim contenttodid As String = ""
                                                        If listVersion.VersionLabel = version.VersionLabel Then
                                                            Dim contentversion As String = "V" & version.VersionLabel
                                                            If tp("vti_sourcecontrolversion").ToString() = contentversion Then
                                                                For Each key In keyvalues
                                                                    If key.ToString() = "ContentTypeId" Then
                                                                        contenttodid = tp(key.ToString()).ToString()
                                                                    End If
                                                                Next

                                                                Dim ct As SPContentTypeCollection = version.File.DocumentLibrary.ContentTypes

                                                                For Each content As SPContentType In ct
                                                                    If content.Id.ToString() = contenttodid Then
                                                                        metadataCollection = content.Name
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    Next

                                                    If metadataCollection = "" Then
                                                        metadataCollection = (listVersion.ListItem("ContentType")).ToString()
                                                    End If
                                                ElseIf list.BaseType = SPBaseType.GenericList Then
                                                    Dim conttype As String = (listVersion("ContentTypeId")).ToString
                                                    Dim ctlists As SPContentTypeCollection = list.ContentTypes
                                                    For Each cti As SPContentType In ctlists
                                                        If cti.Id.ToString = conttype Then
                                                            metadataCollection = cti.Name
                                                        End If
                                                    Next
                                                    If metadataCollection = "" Then
                                                        metadataCollection = (listVersion.ListItem("ContentType")).ToString
                                                    End If
                                                End If

                                            Catch ext As Exception
                                                metadataCollection = ""
                                            End Try

                                        ElseIf item = "RelatedItems" AndAlso fieldType = SPFieldType.Invalid Then

                                            Try
                                                ' Related items in version rows are resolved to
                                                ' names and URLs as in GetMetadata, not counted as
                                                ' in the folder walkers.
                                                Dim itemValue = listVersion(item)

                                                If itemValue.Contains("[") AndAlso itemValue.Contains("]") Then
                                                    itemValue = itemValue.TrimStart("[, ")
                                                    itemValue = itemValue.TrimEnd("], ")
                                                End If
                                                metadataCollection = itemValue.ToString()

                                                Dim metadataCollectionList As New List(Of String)
                                                GetRelatedItemsName(_web, metadataCollection, metadataCollectionList)
                                                metadataCollection = String.Empty
                                                For Each metadataCollectionItem As String In metadataCollectionList
                                                    metadataCollection = metadataCollection + vbCrLf + metadataCollectionItem
                                                Next
                                                If metadataCollection.StartsWith(";") Then
                                                    metadataCollection = metadataCollection.TrimStart(";"c)
                                                End If
                                                If metadataCollection.StartsWith(vbCrLf) Then
                                                    metadataCollection = metadataCollection.Substring(metadataCollection.IndexOf(vbCrLf) + 2)
                                                End If
                                            Catch ext As Exception
                                                metadataCollection = ""
                                            End Try
                                        Else
                                            Try

                                                metadataCollection = listVersion(item).ToString()
                                            Catch ext As Exception
                                                metadataCollection = ""
                                            End Try
                                        End If

                                        check = 1

                                        ' The same two formatting passes as the item rows, except
                                        ' that ColumnBasedValueFormatting receives no item; see
                                        ' its ImageSize case.
                                        If metadataCollection <> "" Then

                                            Try
                                                metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)
                                                metadataCollection = ColumnBasedValueFormatting(item, metadataCollection)

                                                ' Version date values are treated as UTC and
                                                ' converted to the web's regional time zone before
                                                ' the Format cut. A field schema without a Format
                                                ' attribute throws at the check below, and the
                                                ' surrounding catch empties the cell.
                                                If fieldType = SPFieldType.DateTime Then
                                                    Dim datetimeValue As DateTime = DateTime.Parse(metadataCollection)
                                                    datetimeValue = _web.RegionalSettings.TimeZone.UTCToLocalTime(datetimeValue)
                                                    metadataCollection = datetimeValue.ToString()
                                                    Dim schemaDoc As New XmlDocument()
                                                    schemaDoc.LoadXml(listItem.Fields.Item(metadataItemName).SchemaXml)
                                                    Dim xdoc As New XmlDocument()
                                                    xdoc.LoadXml(schemaDoc.InnerXml)
                                                    check = 2
                                                    If xdoc("Field").Attributes("Format").InnerText <> "" Then
                                                        Dim format As String = xdoc("Field").Attributes("Format").InnerText
                                                        Select Case format
                                                            Case "DateOnly"
                                                                If metadataCollection.Contains(" ") Then
                                                                    metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                                                End If
                                                            Case Else
                                                                metadataCollection = metadataCollection
                                                        End Select
                                                        format = ""
                                                    End If
                                                    check = 3
                                                End If

                                                If metadataCollection = "<div></div>" And item = "Body" Or metadataCollection = "<div></div>" And item = "BodyAndMore" Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Text Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Note Then
                                                    metadataCollection = String.Empty
                                                End If

                                            Catch ex As Exception
                                                metadataCollection = ""
                                            End Try

                                        End If

                                        datarow(c) = metadataCollection
                                    End If

                                End If
                            End If

                            metadataCollection = ""
                            c = c + 1

                        Catch ex As Exception

                        End Try
                    Next

                    ' The first version, where count is 0, produces no row; each later one is
                    ' added and inserted on its own.
                    If count <> 0 Then

                        _datatable.Rows.Add(datarow)
                        If datarow IsNot Nothing Then
                            datarow = Nothing
                        End If

                        _dataadapter.Update(_datatable)

                        _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
                        _dataadapter.SelectCommand.Connection = _conn
                    End If

                    count = count + 1

                Catch ex As Exception

                End Try
            Next

            If check = 0 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = metadataCollection
                End Select
            ElseIf check = 2 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = metadataCollection
                End Select
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetVersionHistoryDetails()", _web.Url)

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetVersionHistoryDetails()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try


    End Sub

    '********************************SHAREPOINT 2013 UPDATED CODE TO FETCH RELATED ITEMS**************************************
    Private Sub GetRelatedItemsForSharePoint2013(ByVal val As String, ByVal web As SPWeb)
        ' Splits val at commas. The text after ':' in part 0 becomes itemID; part 1, after ':' and
        ' one more character with backslashes removed, becomes listID; part 2, up to its last '}'
        ' with '|' removed, becomes webID. A missing part or a missing '}' throws and is logged by
        ' the catch.
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim relatedItemsSplit As String() = val.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            Dim listID As String = relatedItemsSplit(1).Substring(relatedItemsSplit(1).IndexOf(":") + 2)
            listID = listID.Replace("\", "")
            Dim webID As String = relatedItemsSplit(2).Substring(relatedItemsSplit(2).IndexOf(":") + 1)
            webID = webID.Substring(0, webID.LastIndexOf("}")).Replace("|", "")
            Dim itemID As String = relatedItemsSplit(0).Substring(relatedItemsSplit(0).IndexOf(":") + 1)
            For Each site As SPWeb In web.Webs

                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                If Object.Equals(site.ID, listID) Then
                    Dim itemName As String = site.Lists(webID).Items(CInt(itemID)).Name
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetRelatedItemsForSharePoint2013()", val, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Version rows for the content-type path. Cells are written only while the item's ContentType
    ''' display value equals _content, and dates are re-rendered without a time zone conversion. The
    ''' check-in comment, size and content type lookups have no handler of their own, so their
    ''' exceptions go to the field-level catch.
    ''' </summary>
    Private Sub GetVersionHistoryDetailsForContentType(ByVal listVersions As SPListItemVersionCollection, ByVal listItem As SPListItem, ByVal metadataItems As List(Of String), ByVal list As SPList)
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim count As Integer = 0
            Dim metadataCollection As String = ""
            Dim check As Integer = 0

            For Each listVersion As SPListItemVersion In listVersions
                Try

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                    Dim datarow As DataRow = _datatable.NewRow()
                    Dim b = listVersion.Fields

                    Dim c As Integer = 7
                    For Each item As String In metadataItems
                        Try

                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                            If String.Equals(listItem.GetFormattedValue("ContentType"), _content, StringComparison.InvariantCultureIgnoreCase) Then
                                datarow("Web_URL") = _web.Url
                                datarow("Web_Title") = _web.Title
                                datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                                datarow("List_Name") = _spList.Title
                                datarow("Item_URL") = listItem.Url
                                datarow("Item_Name") = ""
                                datarow("JobID") = _reportManager.JobID

                                ' The current version, the first entry, stops the field loop once
                                ' the fixed cells are set; no row is added because count is 0.
                                If count = 0 Then
                                    Exit For
                                End If

                                If item <> "LinkFilename23" Then
                                    If item = "Created" Then
                                        datarow(c) = listVersion.Created
                                    ElseIf item = "Author" Then
                                        datarow(c) = listVersion.CreatedBy.LookupValue
                                    ElseIf item = "Editor" Then
                                        Dim result As String = listVersion(item).ToString()
                                        result = result.Substring(result.IndexOf("#") + 1)
                                        result = result.Substring(0, result.IndexOf(","))
                                        datarow(c) = result.Substring(result.IndexOf("#") + 1)
                                    Else
                                        Dim metadataItemName As String = GetDisplayNameOfField(item, list)
                                        Dim fieldType As SPFieldType = listVersion.Fields.Item(metadataItemName).Type
                                        Dim field As SPField = listVersion.Fields.Item(metadataItemName)
                                        check = 0

                                        If item = "_CheckinComment" Then
                                            Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()
                                            For Each version As SPFileVersion In versioncollection
                                                If version.VersionLabel = listVersion.VersionLabel Then
                                                    metadataCollection = version.CheckInComment
                                                End If
                                            Next
                                        ElseIf item = "FileSizeDisplay" Or item = "File_x0020_Size" Then
                                            Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()
                                            For Each version As SPFileVersion In versioncollection
                                                If version.VersionLabel = listVersion.VersionLabel Then
                                                    metadataCollection = version.Size.ToString()
                                                End If
                                            Next
                                        ElseIf item = "ContentType" Then
                                            Dim versioncollection As SPFileVersionCollection = listVersion.ListItem.File.Versions()
                                            For Each version As SPFileVersion In versioncollection
                                                Dim tp As Hashtable = version.Properties
                                                Dim keyvalues As ICollection = tp.Keys
                                                Dim key As Object
                                                Dim contenttodid As String = ""
                                                If listVersion.VersionLabel = version.VersionLabel Then
                                                    Dim contentversion As String = "V" & version.VersionLabel
                                                    If tp("vti_sourcecontrolversion").ToString() = contentversion Then
                                                        For Each key In keyvalues
                                                            If key.ToString() = "ContentTypeId" Then
                                                                contenttodid = tp(key.ToString()).ToString()
                                                            End If
                                                        Next

                                                        Dim ct As SPContentTypeCollection = version.File.DocumentLibrary.ContentTypes

                                                        For Each content As SPContentType In ct
                                                            If content.Id.ToString() = contenttodid Then
                                                                metadataCollection = content.Name
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' A null value throws to the field-level catch, which
                                            ' leaves this field's cell unset.
                                            metadataCollection = listVersion(item).ToString()
                                        End If

                                        check = 1

                                        If metadataCollection <> "" Then
                                            metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)
                                            metadataCollection = ColumnBasedValueFormatting(item, metadataCollection)

                                            If fieldType = SPFieldType.DateTime Then
                                                Dim datetimeValue As DateTime = DateTime.Parse(metadataCollection)
                                                datetimeValue.ToLocalTime()
                                                metadataCollection = datetimeValue.ToString()
                                                Dim schemaDoc As New XmlDocument()
                                                schemaDoc.LoadXml(listItem.Fields.Item(metadataItemName).SchemaXml)
                                                Dim xdoc As New XmlDocument()
                                                xdoc.LoadXml(schemaDoc.InnerXml)
                                                check = 2
                                                If xdoc("Field").Attributes("Format").InnerText <> "" Then
                                                    Dim format As String = xdoc("Field").Attributes("Format").InnerText
                                                    Select Case format
                                                        Case "DateOnly"
                                                            If metadataCollection.Contains(" ") Then
                                                                metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                                            End If
                                                        Case Else
                                                            metadataCollection = metadataCollection
                                                    End Select
                                                    format = ""
                                                End If
                                                check = 3
                                            End If

                                            If metadataCollection = "<div></div>" And item = "Body" Or metadataCollection = "<div></div>" And item = "BodyAndMore" Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Text Or metadataCollection = "<div></div>" And fieldType = SPFieldType.Note Then
                                                metadataCollection = String.Empty
                                            End If
                                        End If

                                        datarow(c) = metadataCollection
                                    End If
                                End If

                                metadataCollection = ""
                                c = c + 1
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                    If count <> 0 Then

                        _datatable.Rows.Add(datarow)
                        If datarow IsNot Nothing Then
                            datarow = Nothing
                        End If

                        _dataadapter.Update(_datatable)

                        _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
                        _dataadapter.SelectCommand.Connection = _conn
                    End If

                    count = count + 1

                Catch ex As Exception

                End Try
            Next

            If check = 0 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = ""
                End Select
            ElseIf check = 2 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = metadataCollection
                End Select
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "GetVersionHistoryDetailsForContentType()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Content-type path: reads the list's items with a recursive scope ordered by file name and
    ''' writes a row for each item whose ContentType display value equals _content, ignoring case.
    ''' It adds version rows, then also walks the root folder's subfolders with subFoldersInViews1
    ''' using the same query.
    ''' </summary>
    Private Sub WriteListContentTypeMetadataInformationIntoDB(ByVal web As SPWeb, ByVal list As SPList, ByVal fields As List(Of String))

        Dim check As Integer
        Try

            Dim spQuery As New SPQuery
            Dim subFolder As SPFolderCollection = list.RootFolder.SubFolders
            Dim listType As SPBaseType
            listType = list.BaseType

            ' Scope="Recursive" makes GetItems return items from all folders rather than only the
            ' root, and ordering on FileLeafRef inserts rows in file or item name order.
            spQuery.ViewAttributes = "Scope=""Recursive"""
            spQuery.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            spQuery.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            Dim metadataCollection As String = ""
            Dim listItems As SPListItemCollection = list.GetItems(spQuery)

            If listItems IsNot Nothing Then
                For Each listItem As SPListItem In listItems
                    Try

                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        Dim datarow As DataRow
                        ' A row object is created for every item, but it is filled and added only
                        ' when the content type matches.
                        datarow = _datatable.NewRow()

                        Dim j As Integer = 7

                        If String.Equals(listItem.GetFormattedValue("ContentType"), _content, StringComparison.InvariantCultureIgnoreCase) Then
                            metadataCollection = ""
                            datarow("Web_URL") = _web.Url
                            datarow("Web_Title") = _web.Title
                            datarow("List_URL") = _spList.RootFolder.ServerRelativeUrl
                            datarow("List_Name") = _spList.Title
                            datarow("Item_URL") = listItem.Url
                            datarow("Item_Name") = listItem.Name
                            datarow("JobID") = _reportManager.JobID

                            For Each item As String In fields

                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                                ' Each internal name is mapped to its title to read the field
                                ' type. A name missing from the item's fields makes Fields.Item
                                ' throw; the item-level catch logs it, and that item gets no row.
                                Dim metadataItemName As String = GetDisplayNameOfField(item, list)

                                Dim fieldType As SPFieldType = listItem.Fields.Item(metadataItemName).Type

                                Dim field As SPField = listItem.Fields.Item(metadataItemName)
                                check = 0
                                metadataCollection = ""
                                If item = "RelatedItems" AndAlso fieldType = SPFieldType.Invalid Then

                                    Dim itemValue = listItem.Item(item)
                                    If itemValue.Contains("[") AndAlso itemValue.Contains("]") Then
                                        itemValue = itemValue.TrimStart("[, ")
                                        itemValue = itemValue.TrimEnd("], ")
                                    End If
                                    Dim rCount As Integer = 0
                                    Dim relatedItemsArray As String() = Nothing
                                    metadataCollection = itemValue.ToString()
                                    If Not String.IsNullOrEmpty(metadataCollection) Then
                                        If metadataCollection.Contains("}") Then
                                            relatedItemsArray = metadataCollection.Split(New [Char]() {"}"c})
                                            If relatedItemsArray.Count <= 0 Then
                                                rCount = 0
                                            Else
                                                rCount = relatedItemsArray.Count - 1
                                            End If
                                        End If
                                    Else
                                        rCount = 0
                                    End If
                                    metadataCollection = IIf(rCount <= 1, rCount.ToString() & " related item", rCount.ToString() & " related items")
                                Else
                                    ' A null value throws here as well, and that item gets no row.
                                    metadataCollection = listItem(item).ToString()

                                End If

                                check = 1

                                If metadataCollection <> "" Then

                                    metadataCollection = TypeRelatedValuesFormatting(item, metadataCollection, fieldType, field, listItem)
                                    metadataCollection = ColumnBasedValueFormatting(item, metadataCollection, listItem)

                                    If fieldType = SPFieldType.DateTime Then
                                        ' Only text that parses is re-rendered in the current
                                        ' culture, with no time zone conversion, and then trimmed
                                        ' by the field's Format; a schema without Format throws
                                        ' and drops the item.
                                        If IsValidDateString(metadataCollection) Then

                                            Dim datetimeValue As DateTime = DateTime.Parse(metadataCollection)
                                            metadataCollection = datetimeValue.ToString()
                                            Dim schemaDoc As New XmlDocument()
                                            schemaDoc.LoadXml(listItem.Fields.Item(metadataItemName).SchemaXml)
                                            Dim xdoc As New XmlDocument()
                                            xdoc.LoadXml(schemaDoc.InnerXml)

                                            check = 2

                                            If xdoc("Field").Attributes("Format").InnerText <> "" Then
                                                Dim format As String = xdoc("Field").Attributes("Format").InnerText
                                                Select Case format
                                                    Case "DateOnly"
                                                        If metadataCollection.Contains(" ") Then
                                                            metadataCollection = metadataCollection.Substring(0, metadataCollection.IndexOf(" "))
                                                        End If
                                                    Case Else
                                                        metadataCollection = metadataCollection
                                                End Select
                                                format = ""
                                            End If
                                        End If
                                    End If

                                End If

                                ' For Folder items, empty child-count fields are filled from the
                                ' folder itself: ItemCount for ItemChildCount and the subfolder
                                ' count for FolderChildCount. The numbers become text on
                                ' assignment.
                                If metadataCollection = "" And item = "ItemChildCount" And _content = "Folder" Then
                                    metadataCollection = listItem.Folder.ItemCount
                                ElseIf metadataCollection = "" And item = "FolderChildCount" And _content = "Folder" Then
                                    metadataCollection = listItem.Folder.SubFolders.Count
                                End If

                                datarow(j) = metadataCollection
                                metadataCollection = ""

                                j = j + 1
                            Next

                            _datatable.Rows.Add(datarow)
                            If datarow IsNot Nothing Then
                                datarow = Nothing
                            End If


                            ' As in the folder walkers, the buffer is not cleared. Rows already
                            ' sent are unchanged after Update and are not inserted again.
                            _dataadapter.Update(_datatable)
                            _dataadapter.SelectCommand = New SqlCommand("SELECT * FROM " + _TablenameOfCollector, _conn)
                            _dataadapter.SelectCommand.Connection = _conn

                            Dim listVersions1 As SPListItemVersionCollection = listItem.Versions
                            If listVersions1 IsNot Nothing Then
                                ' Items with no versions skip the history step;
                                ' GetVersionHistoryDetails itself ignores the first, current
                                ' entry.
                                If listVersions1.Count() = 0 Then Continue For
                                GetVersionHistoryDetails(listVersions1, listItem, fields, list)
                            End If

                        End If

                    Catch t As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "WriteListContentTypeMetadataInformationIntoDB()", "1", _web.Url)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", t.Message)
                    End Try
                Next

                ' After the root-level items, each subfolder tree is walked with the same
                ' recursive query by subFoldersInViews1.
                If subFolder.Folder.SubFolders.Count > 0 Then
                    subFoldersInViews1(subFolder.Folder.SubFolders, spQuery, list, fields)
                End If
            End If

            If check = 0 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = metadataCollection
                End Select
            ElseIf check = 1 Then
                Select Case Err.Number
                    Case 13
                        metadataCollection = metadataCollection
                End Select
            ElseIf check = 2 Then
                Select Case Err.Number
                    Case 91
                        metadataCollection = metadataCollection
                End Select
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "WriteListContentTypeMetadataInformationIntoDB()", _web.Url)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "WriteListContentTypeMetadataInformationIntoDB()", _web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub



    ''' <summary>
    ''' Returns True when DateTime.Parse accepts the text under the current culture and False on any
    ''' exception, so callers can keep unparseable date text instead of throwing.
    ''' </summary>
    Private Function IsValidDateString(ByVal dateString As String) As Boolean
        Try
            Dim testDate As DateTime = DateTime.Parse(dateString)
            Return True
        Catch inner As Exception
            Return False
        End Try
    End Function

    '********************CAML QUERY FUNCTIONS FOR FULL METADATA COLLECTION START*******************************
    Public Shared Function ListMetadataCollections(ByVal list As SPList, ByVal view As String, ByVal metadataFormat As String) As String
        ' Builds the column list for CREATE TABLE: seven fixed columns, then one nVarchar(3999)
        ' column per reported field named by its display name. A [Version] nVarchar(255) column
        ' follows when no field is named "Version", and the trailing ", " is removed. The field
        ' order here must match the order in which the writers fill cells from index 7.
        Dim columns As String = ""
        Dim columnsArrayList As New Hashtable()
        Dim iscolumnLength As Boolean = False
        If String.Equals(columns, "") Then
            Dim Fields As SPViewFieldCollection = Nothing
            Dim Listviews As SPViewCollection = list.Views
            ' The last view whose title matches view, ignoring case, supplies the fields.
            For Each Views As SPView In Listviews
                If String.Equals(Views.Title, view, StringComparison.InvariantCultureIgnoreCase) Then
                    Fields = Views.ViewFields()
                End If
            Next
            Dim maxLength As Integer = 0

            Dim metaDataItems As New List(Of String)
            Dim listColumnQueue As New Queue()
            Dim columnDisplayName As String

            ' In "View" mode the column names come from GetFieldDisplayName, which falls back to
            ' the internal name when the list has no such field.
            If Fields IsNot Nothing And String.Equals(metadataFormat, "View") Then
                iscolumnLength = True
                columns = "[jobID] int,[Web_URL] nVarchar(2500), [Web_Title] nVarchar(1250), [List_URL] nVarchar(2500), [List_Name] nVarchar(1250), [Item_URL] nVarchar(1250),  [Item_Name] nVarchar(1250), "
                For i As Integer = 0 To Fields.Count - 1

                    iscolumnLength = True
                    columnDisplayName = GetFieldDisplayName(Fields(i), list)

                    Try
                        ' Hashtable.Add throws on a name already used, which sends duplicates to
                        ' checkValidNames for a numeric suffix. Example: three fields titled
                        ' "Title" give "Title", "Title_1" and "Title_2". The third first tries
                        ' "Title_1", finds it queued, cuts at the first '_' and tries "Title_2".
                        columnsArrayList.Add(columnDisplayName, "")
                        listColumnQueue.Enqueue(columnDisplayName)

                    Catch ex As Exception
                        maxLength = maxLength + 1

                        columnDisplayName = columnDisplayName & "_" & maxLength.ToString()
                        checkValidNames(columnDisplayName, listColumnQueue, maxLength, columnsArrayList)
                        maxLength = 0
                    End Try

                Next
                For Each item As String In listColumnQueue
                    ' Names are wrapped in brackets, and a ']' inside is doubled, the T-SQL escape
                    ' for a bracketed identifier, so "A]B" becomes [A]]B].
                    columns = String.Format("{0}[{1}] nVarchar(3999), ", columns, item.ToString().Replace("]", "]]"))
                Next

            Else
                ' Schema used for content types and when no view matched. The second column is
                ' spelled web_URL here, which rows still reach as "Web_URL" because DataRow
                ' lookups by name fall back to a case-insensitive match.
                columns = "[jobID] int,[web_URL] nVarchar(2500), [Web_Title] nVarchar(1250), [List_URL] nVarchar(2500), [List_Name] nVarchar(1250), [Item_URL] nVarchar(1250),  [Item_Name] nVarchar(1250), "
                If String.Equals(metadataFormat, "ContentType") Then
                    Dim ContentTypeFields As SPFieldCollection = Nothing
                    Dim contentCollection As SPContentTypeCollection = list.ContentTypes

                    Try
                        For Each content As SPContentType In contentCollection
                            If String.Equals(content.Name, view, StringComparison.InvariantCultureIgnoreCase) Then

                                ContentTypeFields = content.Fields
                            End If
                        Next
                    Catch ex As Exception
                        If columnsArrayList.Count = 0 Then
                            If metadataFormat = "View" Then
                            ElseIf metadataFormat = "ContentType" Then
                            End If
                            columns = ""
                        End If
                    End Try

                    Try

                        ' Only non-hidden fields, by title, in the content type's field order,
                        ' matching the filter GetListMetadataInformation uses for the internal
                        ' names it writes. A duplicate title is renamed on the field object itself
                        ' before checkValidNames queues it.
                        For Each contentTypeField As SPField In ContentTypeFields
                            iscolumnLength = True
                            If contentTypeField.Hidden = False Then
                                Try

                                    columnsArrayList.Add(contentTypeField.Title, "")
                                    listColumnQueue.Enqueue(contentTypeField.Title)

                                Catch ex As Exception
                                    maxLength = maxLength + 1

                                    contentTypeField.Title = contentTypeField.Title & "_" & maxLength.ToString()
                                    checkValidNames(contentTypeField.Title, listColumnQueue, maxLength, columnsArrayList)
                                    maxLength = 0
                                End Try

                            End If
                        Next
                        For Each item As String In listColumnQueue
                            columns = String.Format("{0}[{1}] nVarchar(3999), ", columns, item.ToString().Replace("]", "]]"))
                        Next

                    Catch ex As Exception
                        ' When no content type matched, ContentTypeFields is Nothing, the loop
                        ' throws, and the column list is emptied.
                        If columnsArrayList.Count = 0 Then
                            If metadataFormat = "View" Then
                            ElseIf metadataFormat = "ContentType" Then

                            End If
                        End If
                        columns = ""
                    End Try
                End If
            End If


            If columnsArrayList.Count = 0 Then
                Select Case metadataFormat
                    Case "View"
                    Case "ContentType"
                End Select
            End If

            ' Adds a [Version] column unless a field's column is already named Version; it takes
            ' the position right after the field columns.
            If columnsArrayList IsNot Nothing And columnsArrayList.Count > 0 Then
                If Not columnsArrayList.Contains("Version") Then
                    columns = columns + "[Version] nVarchar(255), "
                End If
            End If
            ' Drops the separator left by the last definition, so "..., [Version] nVarchar(255), "
            ' ends at the closing parenthesis of nVarchar(255).
            If columns <> "" And columns.EndsWith(", ") Then
                columns = columns.Substring(0, columns.Length - 2)
            End If
        End If
        ' iscolumnLength stays False only when no view matched in "View" mode and no content-type
        ' field was visited. With nothing collected, the missing view is logged with the list
        ' title and "" is returned.
        If Not iscolumnLength Then
            If columnsArrayList.Count = 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetadataDataCollector", "ListMetadataCollections()", "List:  " & list.Title & "does not have the view name: " & view)
                columns = ""
                Return columns
            End If
        End If

        Return columns
    End Function


    ''' <summary>
    ''' Finds a free suffixed name. While the queue already holds the name, the part before the
    ''' first '_' gets the next number; for example, "Due_Date_1" already queued would become
    ''' "Due_2". The free name is added to the queue, which fixes column order, and to the
    ''' hashtable, which catches later duplicates. Callers rely on this registration.
    ''' </summary>
    Public Shared Function checkValidNames(ByVal name As String, ByVal collection As System.Collections.Queue, ByVal index As Integer, ByVal hashCollection As System.Collections.Hashtable) As String
        If collection.Contains(name) Then

            name = name.Substring(0, name.IndexOf("_"))
            index = index + 1

            name = name & "_" & index.ToString()
            checkValidNames(name, collection, index, hashCollection)
        Else
            name = name
            hashCollection.Add(name, "")
            collection.Enqueue(name)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Returns the title of the list field with this exact internal name, the last match winning,
    ''' or the internal name itself when none matches. A list with no fields leaves "". The five
    ''' fixed report names map to themselves even when a list field with that internal name has
    ''' another title.
    ''' </summary>
    Public Shared Function GetFieldDisplayName(ByVal internalName As String, ByVal list As SPList) As String
        Dim fieldDisplayName As String = ""

        Dim myFields As Microsoft.SharePoint.SPFieldCollection = list.Fields

        For Each field As SPField In myFields
            If (String.Equals(field.InternalName, internalName)) Then
                fieldDisplayName = field.Title
            End If
            If (String.Equals(fieldDisplayName, "")) Then
                fieldDisplayName = internalName
            End If
        Next

        If String.Equals(internalName, "Web URL") Then
            fieldDisplayName = "Web URL"
        ElseIf String.Equals(internalName, "Web Title") Then
            fieldDisplayName = "Web Title"
        ElseIf String.Equals(internalName, "List URL") Then
            fieldDisplayName = "List URL"
        ElseIf String.Equals(internalName, "List Name") Then
            fieldDisplayName = "List Name"
        ElseIf String.Equals(internalName, "Item Name") Then
            fieldDisplayName = "Item Name"
        End If


        Return fieldDisplayName
    End Function

End Class
