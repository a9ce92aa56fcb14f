' Holds the cleanup choices as per-instance flags, all off by default, plus two shared data-folder
' paths.
Namespace TaskCleaner
Public Class CleanupSettings
    Public CleanupExportedPowerReports As Boolean = False
    Public CleanupWorkerFiles As Boolean = False
    Public UninstallProduct As Boolean = False

    Public Shared Commonuserdatapath As String
    Public Shared CommonApplicationDataFolderPath As String
End Class
End Namespace
