' Defines a contract for gathering report data from a SharePoint web and optional narrower
' objects.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Interface ICollectReport
    Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing)
End Interface
