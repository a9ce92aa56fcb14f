' Written for the build: the scope names that some collectors compare IReportManager.Scope with.
' Their values are the numbers ReportScopeExecutor gives each scope of the report's category.

''' <summary>
''' Site category scopes, as SiteVisitorsDataCollector names them.
''' </summary>
Friend Enum ReportScope
    SingleWeb = 1
    ListOfWebs = 2
    All = 3
End Enum

''' <summary>
''' Site category scopes, as the monthly usage collectors name them.
''' </summary>
Friend Enum CollectFor
    CollectForWebOnly = 1
    CollectForWebSite = 2
    CollectForTenant = 3
End Enum

''' <summary>
''' List category scopes: one list, or every list of the web application.
''' </summary>
Friend Enum ScopeType
    List = 1
    Site = 4
End Enum

''' <summary>
''' Scopes of the reports that walk sites under "No Scope": a site tree or a web application.
''' </summary>
Friend Enum ScopePriority
    Web = 1
    WebApplication = 2
End Enum

Namespace Utilities
    ''' <summary>
    ''' List category scopes: spScope_List is one list.
    ''' </summary>
    Friend Enum ScopeOptions
        spScope_List = 1
    End Enum
End Namespace

Friend NotInheritable Class ReportingConstants
    Public Const NewLine As String = vbCrLf
End Class
