/*
 * Maps a report's display name to the text shown when that report returns no records. A single
 * method does this with a string switch in which each case returns at once. Names that match no
 * case, including null, get a generic message. The class has no fields, so calls need no set-up
 * and can come in any order. Comments inside the switch group the cases by report pane, and
 * several reports share the same wording.
 */
using System;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Holds no state, so one instance can be shared and reused for any number of reports.
    /// </summary>
    public class ReportAnalyzer
    {
        /// <summary>
        /// Returns a message for any input and never throws. A C# switch on a string compares by
        /// exact, case-sensitive ordinal equality, so "site features" or "Site Features " with a
        /// trailing space does not match its case and gets the default text. A null or empty name
        /// also matches no case and reaches the default.
        /// </summary>
        public string GetContextualMessageForNoRecords(string reportName)
        {

            // Case labels must be distinct constants, so adding a name that already appears below
            // fails to compile. A report needing new wording must edit its existing case rather
            // than add a second one.
            switch (reportName)
            {
                // These audit messages assume the report was filtered by a date range; the wording
                // says so, but this method neither sees nor checks any dates.
                case "Audit Checked-In Items":
                    return "No items checked-in within the specified date range.";

                case "Audit Checked-Out Items":
                    return "No items checked-out within the specified date range.";

                case "Audit Copied Items":
                    return "No items copied within the specified date range.";

                case "Audit Custom Events":
                    return "No custom events happened within the specified date range.";

                case "Audit Deleted Lists":
                    return "No lists deleted within the specified date range.";

                case "Audit Deleted Sites":
                    return "No sites deleted within the specified date range.";

                // Group member, permission, permission level, profile and settings changes all
                // return the same generic text. Changing one of these cases leaves the others as
                // they are.
                case "Audit Group Member Changes":
                    return "No changes happened within the specified date range.";

                case "Audit Item Actions":
                    return "No actions performed within the specified date range.";

                case "Audit Log Trimming":
                    return "No log trimming done within the specified date range.";

                case "Audit Page Visits":
                    return "No visits happened within the specified date range.";

                case "Audit Permission Changes":
                    return "No changes happened within the specified date range.";

                case "Audit Permission Level Changes":
                    return "No changes happened within the specified date range.";

                case "Audit Profile Changed":
                    return "No changes happened within the specified date range.";

                case "Audit Renamed Items":
                    return "No items renamed within the specified date range.";

                case "Audit Restored Items":
                    return "No items restored within the specified date range.";

                case "Audit Search":
                    return "No search happened within the specified date range.";

                case "Audit Settings Changes":
                    return "No changes happened within the specified date range.";

                case "Audit Visited Items":
                    return "No items visited within the specified date range.";

                // The parenthesised suffix is part of the key, so the caller must pass the full
                // name, brackets included, to get this message.
                case "Checked Out Documents (Library only)":
                    return "No documents checked out within the specified date range.";

                // The feature and solution reports list configuration rather than events over
                // time, so their messages do not mention a date range.
                case "Farm Features":
                    return "No features found";

                // These three messages mention both items and documents, covering lists and
                // libraries in one sentence.
                case "Last Deleted Items":
                    return "No items / documents deleted within the specified date range.";

                case "Last Modified Items":
                    return "No items / documents modified within the specified date range.";

                case "Newly Added Items":
                    return "No items / documents added within the specified date range.";

                case "Sandboxed Solutions":
                    return "No solutions found.";

                case "Site Collection Features":
                    return "No features found.";

                case "Site Features":
                    return "No features found.";

                case "Web Application Features":
                    return "No features found.";

                case "Web Part Pages Security":
                    return "No security found.";

                //Security Pane reports

                case "Authentication Providers":
                    // None of the security pane messages refer to a date range, so they read the
                    // same whatever period the caller used.
                    return "No providers found.";

                // The three effective-permission reports share identical text and differ only in
                // the scope named in the key.
                case "Effective Permissions of list items":
                    return "No permissions found.";

                case "Effective Permissions of lists":
                    return "No permissions found.";

                case "Effective Permissions of sites":
                    return "No permissions found.";

                case "List Folders Security":
                    return "No folder security found.";

                case "List Item Security":
                    return "No list item security found.";

                case "List Permissions":
                    return "No list permissions granted.";

                case "Site Collection Administrators":
                    return "No administrators found.";

                case "Site Group Settings":
                    return "No group settings found.";

                case "Site Permission Levels":
                    return "No permission levels found.";

                case "Site Permissions":
                    return "No permissions granted.";

                //Content Reports

                case "Content Alerts":
                    return "No alerts found.";

                case "Content Databases":
                    return "No databases found.";

                case "File Types":
                    return "No file types found.";

                // In the content group, the activity, hit, visit and usage reports mention the
                // date range, while the inventory reports such as columns, views and lists do not.
                case "List Activity":
                    return "No activity happened within the specified date range.";

                case "List Columns":
                    return "No columns found.";

                case "List Content Type Utilization":
                    return "No content type found.";

                case "List Hits":
                    return "No hits occurred within the specified date range.";

                // Each "- Monthly Usage" variant is its own key returning the same text as its
                // base report. "List Hits - Monthly Usage" matches only this case, never "List
                // Hits".
                case "List Hits - Monthly Usage":
                    return "No hits occurred within the specified date range.";

                case "List Item Metadata":
                    return "No metadata found.";

                case "List Item Summary":
                    return "No list items found.";

                case "List Summary":
                    return "No lists found.";

                case "List Views":
                    return "No views found.";

                case "List Visits":
                    return "No visits happened within the specified date range.";

                case "List Workflow Settings":
                    return "No workflow configured.";

                case "List Workflow Status":
                    return "No workflow status found.";

                case "Managed Metadata Collection":
                    return "No metadata collection found.";
                    
                case "Page Hits":
                    return "No hits occurred within the specified date range.";

                // The page hit and visit messages match those of the list-level reports above, so
                // a user sees the same phrasing at either level.
                case "Page Hits - Monthly Usage":
                    return "No hits occurred within the specified date range.";
                   
                case "Page Visits":
                    return "No visits happened within the specified date range.";

            
                case "Publishing Pages and Layouts":
                    return "No publishing pages found.";

                case "Site Activity":
                    return "No activity happened within the specified date range.";

                case "Site Hits Summary":
                    return "No hits occurred within the specified date range.";

                // The site hit and visitor variants follow the same pattern, with the monthly name
                // as a separate key carrying identical text.
                case "Site Hits Summary - Monthly Usage":
                    return "No hits occurred within the specified date range.";

                case "Site Usage Summary":
                    return "No usage records found within the specified date range.";

                case "Site Visitors":
                    return "No visitors found within the specified date range.";

                case "Site Visitors - Monthly Usage":
                    return "No visitors found within the specified date range.";

                case "Web Pages":
                    return "No web pages found.";

                //Farm Configuration

                case "Alternate Access Mappings":
                    // Farm configuration messages say "configured" or "found" rather than naming a
                    // period, because these reports take no date range.
                    return "No mappings configured.";

                // The external-resource variant needs its own case because a longer name does not
                // match a shorter label.
                case "Alternate Access Mappings - External Resource":
                    return "No mappings configured.";

                case "List Templates":
                    return "No templates found.";

                case "Managed Paths":
                    return "No managed paths found.";

                case "Site Collection Workflow Templates":
                    return "No workflow templates found.";

                case "Site Columns":
                    return "No columns found.";

                case "Site Content Types":
                    return "No content types found.";

                case "Site Templates":
                    return "No templates found.";

                case "Site Workflows":
                    return "No workflows found.";
                
                case "Web Parts":
                        return "No web parts found.";

                //License Reports

                case "Inactive Users":
                    // This is the only case in the license group.
                    return "No inactive users found.";


                //Stale Reports

                case "Stale Documents":
                    // The stale reports each name their own object type, so the user can tell
                    // which kind of content had no matches.
                    return "No stale documents found.";

                case "Stale Sites":
                    return "No stale sites found.";

                case "Stale Lists":
                    return "No stale lists found.";

                //Permission Reports

                case "List Items with Empty Permission":
                    // The empty-permission and unique-permission cases come in sets of three for
                    // list items, lists and sites. Each set must be kept in step by hand when the
                    // wording changes.
                    return "No empty permission item found.";

                case "Lists with Empty Permission":
                    return "No empty permission list found.";

                case "Sites with Empty Permission":
                    return "No empty permission site found.";

                case "List Items with Unique Permissions":
                    return "No unique permission item found.";

                case "Lists with Unique Permissions":
                    return "No unique permission list found.";

                case "Sites with Unique Permissions":
                    return "No unique permission site found.";

                // Here the message describes the objects the report looks for, unique objects
                // whose permissions still match the parent, rather than repeating the report name.
                case "Inheritance Broken but no changes to Permissions":
                    return "No unique objects with parent permission found.";

                // The search and SEO property cases are matched the same way as the others, by
                // exact display name.
                case "Search Application Managed Properties":
                    return "No managed properties found.";

                case "Search Application Crawled Properties":
                    return "No crawled properties found.";

                case "SEO Properties":
                        return "No SEO properties found.";

                // Catches every unmatched name. For example, "Unknown Report", "audit search" in
                // lower case, and null each return "No records found".
                default:
                    return "No records found";

            }
        }
    }
}
