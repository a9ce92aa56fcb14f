/*
 * Collects basic list data for a SharePoint report when the requested scopes in ec.ba ask for it,
 * and can also collect item metadata, reporting progress before and after. It shares the request
 * manager ec with the child collectors, whose counters it reads and advances. The finally block
 * always ends the XML output with a completed Data element. In "List" or "SnapShot-List" modes it
 * then hands the log file to the activity handler. Two recursive helpers walk nested webs and run
 * a collector per list.
 */
using Microsoft.SharePoint;
using System;
namespace Collectors
{
internal class ListBaseDataCollector : CollectorBase
{
#region field
SPSite site;
SPUser user;
string listStartTime;
#region Constructor
internal ListBaseDataCollector(ReportCollection.ReportRequestManager requestManager) : base("ListBaseDataCollector", requestManager)
{
listStartTime = "";
ec = requestManager;
}
#endregion
#region Method
/// This method collects the list basic data.
protected override bool OnCollect()
{
bool res = false;
try
{
// Any one of the three scope entries turns collection on; with none, only the finally block runs.
if ((ec.ba.Contains("Full") == true) ||
(ec.ba.Contains("Lists and Libraries") == true) ||
(ec.ba.Contains("Lists") == true))
{
P2jyuZ = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
ec.progressPercent = ec.processedCount / TotalCount * 100d;
using (d.ProgressStatus2 progressStatus = new d.ProgressStatus2())
{
progressStatus.SiteStatus = "Collecting  List details...";
progressStatus.WebsProcessed = ec.websProcessed;
progressStatus.WebsRemaining = TotalWebCount - ec.websProcessed;
progressStatus.ListsProcessed = ec.listsProcessed;
progressStatus.ListsRemaining = TotalListCount - ec.listsProcessed;
progressStatus.ListItemsProcessed = ec.bw;
progressStatus.ListItemsRemaining = TotalListItemsCount - ec.bw;
this.SendProgressStatus(progressStatus);
}
ListDataCollector bilr = new ListDataCollector(ec);
res = bilr.CollectData();
// Runs after list data, and its result overwrites res, so the return value reflects the last
// collector run.
if ((ec.ba.Contains("Full") == true) ||
(ec.ba.Contains("ListContentWithMetadata") == true) ||
(ec.ba.Contains("List Content With Metadata") == true))
{
ListItemMetaDataCollector bc1 = new ListItemMetaDataCollector(ec);
bc1.listStartTime = listStartTime;
res = bc1.CollectData();
}
// Advanced after collection so the second status report counts this list as processed.
ec.processedCount++;
ec.listsProcessed++;
P2jyuZ = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
ec.progressPercent = ec.processedCount / TotalCount * 100d;
using (d.ProgressStatus2 progressStatus = new d.ProgressStatus2())
{
progressStatus.SiteStatus = "Collecting  List Completed...";
progressStatus.WebsProcessed = ec.websProcessed;
progressStatus.WebsRemaining = TotalWebCount - ec.websProcessed;
progressStatus.ListsProcessed = ec.listsProcessed;
progressStatus.ListsRemaining = TotalListCount - ec.listsProcessed;
progressStatus.ListItemsProcessed = ec.bw;
progressStatus.ListItemsRemaining = TotalListItemsCount - ec.bw;
this.SendProgressStatus(progressStatus);
}
}
}
catch (Exception ex)
{
ErrorLogHost.ErrorLogger.getLogger().OnWriteLog("ListBaseDataCollector", "OnCollect",
new string[] { ex.Message });
}
finally
{
// Runs even after an exception, closing the writer so nothing more can be written to it.
XmlWriter2.WriteStartElement("Data");
ReportCollection.XmlWriterHelper.WriteElement<string>(
XmlWriter2, "Scope", "Completed");
ReportCollection.XmlWriterHelper.WriteElement<string>(
XmlWriter2, "JobId", ec.bb);
XmlWriter2.WriteEndElement();
XmlWriter2.Flush();
XmlWriter2.Close();
// Rewinds so later readers of the stream start at its beginning.
MessageLog.MessageStream.Position = 0;
try
{
if (ec.bm == "List" || ec.bm == "SnapShot-List")
{
string xmlLoggerFileName = "";
// br picks which writer holds the log; its path is read before Dispose.
if (ec.br == true)
{
xmlLoggerFileName = ec.SourceWriter.GetLogFilePath();
((IDisposable)ec.SourceWriter).Dispose();
}
else
{
xmlLoggerFileName = ec.bs.GetLogFilePath();
((IDisposable)ec.bs).Dispose();
}
System.IO.FileStream fileStream = new System.IO.FileStream(xmlLoggerFileName, System.IO.FileMode.Open);
if (m_activityLoggingHandler != null)
m_activityLoggingHandler.OnActivityLog(fileStream);
}
}
catch (Exception)
{
}
}
return res;
}
private bool GetListItems(
SPWebCollection webs)
{
bool res = false;
try
{
// Sets the current web and list on ec before each collector, recursing depth-first into sub-webs;
// res keeps only the last result.
foreach (SPWeb obj in webs)
{
ec.bc = obj.ID;
foreach (SPList obj1 in obj.Lists)
{
ec.CurrentListId = obj1.ID;
ListItemMetaDataCollector bc = new ListItemMetaDataCollector(ec);
res = bc.CollectData();
}
if (obj.Webs.Count > 0)
res = GetListItems(obj.Webs);
}
}
catch (Exception ex)
{
ErrorLogHost.ErrorLogger.getLogger().OnWriteLog("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
}
return res;
}
private bool GetLists(
SPWebCollection webs)
{
bool res = false;
try
{
// Same walk as GetListItems, running the list-data collector instead.
foreach (SPWeb obj in webs)
{
ec.bc = obj.ID;
foreach (SPList obj1 in obj.Lists)
{
ec.CurrentListId = obj1.ID;
ListDataCollector bilr = new ListDataCollector(ec);
res = bilr.CollectData();
}
if (obj.Webs.Count > 0)
res = GetLists(obj.Webs);
}
}
catch (Exception ex)
{
ErrorLogHost.ErrorLogger.getLogger().OnWriteLog("BuiltInListReport", "GetLists", new string[] { ex.Message });
}
return res;
}
#endregion
#endregion
}
}
