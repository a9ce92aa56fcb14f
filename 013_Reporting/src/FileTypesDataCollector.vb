' Builds a per-extension tally of files and their combined size for one SharePoint list, and saves
' one row per extension into the ReportFileTypes table. The constructor loads that table through a
' data adapter whose insert command comes from a command builder. CollectReportData finds the
' list's root folder and has GetFileTypes walk it recursively into three collections keyed by
' extension. It then writes each extension as its own row. The report manager supplies the
' connection, job id and cancellation checks, which are polled between steps. Errors go to both
' the error log and the manager's report log.
Imports Microsoft
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Logging
Public Class FileTypesDataCollector
    Implements ICollectReport
#Region "Variables"
    Private _dtFileTypes As New DataTable
    Private _adpFileTypes As New SqlClient.SqlDataAdapter
    Private _manager As IReportManager
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Sets the manager's Category to "List". It fills the table from the SELECT * query, which
    ''' gives the table the same columns as ReportFileTypes, and derives the INSERT command from
    ''' that query.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        Dim objCN As New SqlClient.SqlConnection(_manager.ConnectionString)
        _dtFileTypes = New DataTable
        _adpFileTypes = New SqlClient.SqlDataAdapter("Select * from ReportFileTypes", _manager.ConnectionString)
        Dim cbFileTypes As New SqlClient.SqlCommandBuilder(_adpFileTypes)
        _adpFileTypes.InsertCommand = cbFileTypes.GetInsertCommand
        _adpFileTypes.Fill(_dtFileTypes)
    End Sub
#End Region
#Region " ICollectReport.CollectReportData "
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            Dim colfilestypes As New Collection
            Dim colfilescount As New Collection
            Dim colTotalsize As New Collection
            Dim objCommonFunc As New CommonFunctions
            Dim folder As SPFolder
            ' Libraries are addressed by their folder name directly under the web; other lists are
            ' addressed under "lists/".
            If objCommonFunc.IsLibrary(list) = True Then
                folder = web.GetFolder(GetListInternalName(list))
            Else
                folder = web.GetFolder("lists/" & GetListInternalName(list))
            End If
            Dim isLibrary As Boolean = objCommonFunc.IsLibrary(list)
            isLibrary = True
            GetFileTypes(folder, colfilestypes, colfilescount, colTotalsize, isLibrary)
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            ' The three collections share the extension as key, so each extension looks up its own
            ' count and byte total. Each row is added, saved with Update and then cleared, so the
            ' table holds at most one unsaved row at a time.
            For Each strFileType As String In colfilestypes
                If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                Dim objRow As DataRow = _dtFileTypes.NewRow
                objRow("List_URL") = web.Url & "/" & list.RootFolder.Url
                objRow("base_Template") = list.BaseTemplate.ToString
                objRow("list_Name") = list.Title
                objRow("file_Type") = strFileType.ToString
                objRow("count") = colfilescount.Item(strFileType)
                objRow("JobID") = _manager.JobID
                If isLibrary Then
                    ' Converts bytes to megabytes rounded to three decimals. For example, 3145728
                    ' bytes / 1048576 = 3, which is formatted as "3.000" and stored as 3.
                    objRow("total_Size") = CDbl(Format(colTotalsize.Item(strFileType) / 1048576, "#.000"))
                End If
                _dtFileTypes.Rows.Add(objRow)
                If Not objRow Is Nothing Then
                    objRow = Nothing
                End If
                _adpFileTypes.Update(_dtFileTypes)  'update records, table FileTypes
                _dtFileTypes.Rows.Clear()
            Next
        Catch ex As Exception
            ' Dropping any row that was added but not saved keeps a later Update from inserting it
            ' again.
            _dtFileTypes.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FileTypesDataCollector", "CollectReportData()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
    End Sub
#End Region
#Region "Private Functions"
    ''' <summary>
    ''' Derives the list's folder name from its default view URL. It cuts off the view page, then a
    ''' trailing Forms segment, and keeps the last segment. For example,
    ''' "/sites/a/Docs/Forms/AllItems.aspx" becomes "/sites/a/Docs/Forms", then "/sites/a/Docs",
    ''' then "Docs". An empty URL or an error returns "".
    ''' </summary>
    Private Function GetListInternalName(ByVal list As SPList) As String
        Dim strResult As String = ""
        Try
            If list.DefaultViewUrl <> "" Then
                strResult = list.DefaultViewUrl
                strResult = Mid(strResult, 1, InStrRev(strResult, "/") - 1)
                If (strResult & "/").EndsWith("/Forms/") Then
                    strResult = Mid(strResult, 1, InStrRev(strResult, "/") - 1)
                End If
                strResult = Mid(strResult, InStrRev(strResult, "/") + 1)
            End If
            Return strResult
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FileTypesDataCollector", "GetListInternalName()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Tallies files by extension, skipping .aspx pages and the files of any folder named Forms.
    ''' Subfolders of a Forms folder are still walked. The collections receive the extension, its
    ''' running count and, when isLibrary is set, its summed length in bytes.
    ''' </summary>
    Private Sub GetFileTypes(ByVal folder As SPFolder, ByRef colfilestypes As Collection, ByRef colfilescount As Collection, ByRef colTotalSize As Collection, ByVal isLibrary As Boolean)
        Try
            Dim objFile As SPFile
            Dim objSubFolder As SPFolder
            Dim filesize As Long = 0
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            If folder.Name <> "Forms" Then
                For Each objFile In folder.Files
                    If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                    If objFile.Url.ToLower.EndsWith(".aspx") = False Then
                        Dim strFileName As String = objFile.Url
                        ' Keeps the text after the last dot. A URL with no dot is used whole as
                        ' the key.
                        strFileName = Mid(strFileName, InStrRev(strFileName, ".") + 1)
                        Dim bAdd As Boolean = False
                        ' Collection has no contains test, so a failed lookup marks a new
                        ' extension. Collection string keys compare without regard to case.
                        Try
                            Dim strDummy As String = colfilestypes.Item(strFileName)
                        Catch ex As Exception
                            bAdd = True
                        End Try
                        Dim fileCount As Long = 1
                        If isLibrary Then filesize = objFile.Length
                        If bAdd Then
                            colfilestypes.Add(strFileName, strFileName)
                        Else
                            ' Collection items cannot be replaced in place, so the old count and
                            ' size are removed and then re-added under the same key. For example,
                            ' a second .docx of 200 bytes after one of 100 bytes gives a count of
                            ' 2 and a size of 300.
                            fileCount = colfilescount.Item(strFileName) + 1
                            colfilescount.Remove(strFileName)
                            If isLibrary Then
                                filesize = colTotalSize.Item(strFileName) + objFile.Length
                                colTotalSize.Remove(strFileName)
                            End If
                        End If
                        colfilescount.Add(fileCount, strFileName)
                        If isLibrary Then colTotalSize.Add(filesize, strFileName)
                    End If
                Next
            End If
            ' An exception in a subfolder is caught by that call alone. The parent keeps walking
            ' its remaining subfolders and keeps every tally gathered so far.
            For Each objSubFolder In folder.SubFolders
                GetFileTypes(objSubFolder, colfilestypes, colfilescount, colTotalSize, isLibrary)
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FileTypesDataCollector", "GetFileTypes()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
    End Sub

#End Region
End Class
