/*
 * Numbers the audit reports from 0 to 28. Names and values match the first block of AllReportsEnum
 * one for one, so a cast between the two keeps the meaning: AuditSearch is 27 in both. Because the
 * values are explicit, reordering the lines would not change them.
 */
namespace Pelvera.SPInsight.Models
{
    public enum AuditReportsEnum
    {
        AuditCheckedIn = 0,
        AuditCheckedOut = 1,
        AuditCopiedItems = 2,
        AuditItemActions = 3,
        AuditRenamedItems = 4,
        AuditRestoredItems = 5,
        AuditVisitedItems = 6,
        CheckedOutDocuments = 7,
        LastDeletedItems = 8,
        LastModifiedItems = 9,
        NewlyAddedItems = 10,
        AuditPermission = 11,
        AuditPermissionLevel = 12,
        AuditGroupMember = 13,
        AuditProfile = 14,
        AuditSettings = 15,
        WebApplicationUser = 16,
        WebPartPages = 17,
        FarmFeatures = 18,
        SiteFeatures = 19,
        WebApplicationFeatures = 20,
        SiteCollectionFeatures = 21,
        AuditCustomEvents = 22,
        AuditDeletedLists = 23,
        AuditDeletedSites = 24,
        AuditLogTrimming = 25,
        AuditPageVisits = 26,
        AuditSearch = 27,
        SandboxedSolutions = 28
    }

}
