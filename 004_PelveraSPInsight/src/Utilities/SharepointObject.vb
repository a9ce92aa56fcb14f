Namespace Utilities
    ''' <summary>
    ''' The level of the SharePoint object a task works on, as stored in SiteDetails.Scope
    ''' (0 the whole farm, 2 the site collection the tasks are saved with, 3 a list or library).
    ''' </summary>
    Public Enum SharepointObject
        Full = 0
        WebApplication = 1
        SiteCollection = 2
        List = 3
    End Enum
End Namespace
