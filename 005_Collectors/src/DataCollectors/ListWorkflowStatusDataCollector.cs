/*
 * Builds an XML report of list workflow status for the web at the request URL. OnCollect opens the
 * site, writes a Data element, and then walks either that web's lists or the web and its subwebs,
 * depending on the scope. For each list that has workflow status columns, GetListWorkflowStatus
 * runs one CAML query per workflow status. GetListItemDetails then writes a WebInfo/ListInfo pair
 * for each status, with one WorkflowInfo entry per workflow task on each matching item. The query
 * builders read the static thisStatus field, which only GetInformation sets, so GetInformation
 * must run before the CAML strings are built. Errors are logged at each level, and the walk goes
 * on with the next list or web.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Workflow;
using AgentCore;
using DataCollection;
using Progress;

namespace DataCollectors
{
    #region Class definition
    internal class ListWorkflowStatusDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Supplies the URL zone of the request URL and decides whether a list is a document
        /// library, which controls which name is written for an item.
        /// </summary>
        StorageInspector storageInspector;
        /// <summary>
        /// Read at collect time for the report URL, scope and report name.
        /// </summary>
        private ReportRequestManager _mgrsettings;

        internal ListWorkflowStatusDataCollector(ReportRequestManager manager)
            : base("ListWorkflowStatus", manager)
        {
            storageInspector = new StorageInspector();
            _mgrsettings = manager;
        }

        /// <summary>
        /// Returns true in every case, including after a logged exception. A failure shows only in
        /// the error log and in a shorter Data element.
        /// </summary>
        protected override bool OnCollect()
        {
            SPSite site = null;
            SPWeb web = null;
            try
            {
                // The site and web opened here are disposed in the finally block, web first,
                // whether or not collection succeeds.
                site = new SPSite(_mgrsettings.ReportUrl);
                web = site.OpenWeb();
                int scope = _mgrsettings.ReportScope;
                string url = System.Web.HttpUtility.UrlDecode(_mgrsettings.ReportUrl);
                SPUrlZone urlZone = storageInspector.GetUrlZone(_mgrsettings.ReportUrl);
                string absoluteUri = SPWebApplication.Lookup(new Uri(url)).GetResponseUri(urlZone).OriginalString;
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "List Workflow Status");
                XmlWriterExtensions.WriteElement(MessageWriter, "ReportName", _mgrsettings.RequestReportName);
                // Scope 1 covers the lists of this web only. Scope 2 adds the direct child webs
                // the current user can reach. Any other value leaves Data holding only Scope and
                // ReportName.
                if (scope == 1)
                {
                    EnumerateLists(web);
                }
                else if (scope == 2)
                {
                    EnumerateSites(web);
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Flush and Close run even after an error, so the stream keeps everything written
                // so far. Setting Position to 0 rewinds the stream so it can be read from its
                // start.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
                // The web is disposed before the site that opened it.
                if (web != null)
                    web.Dispose();
                if (site != null)
                    site.Dispose();
            }
            return true;
        }

        /// <summary>
        /// The catch wraps the whole loop, so an exception raised while enumerating oWeb.Lists
        /// skips the remaining lists of that web. Errors within a single list are already caught in
        /// GetListWorkflowStatus and do not reach here.
        /// </summary>
        private void EnumerateLists(SPWeb oWeb)
        {
            try
            {
                foreach (SPList list in oWeb.Lists)
                {
                    GetListWorkflowStatus(oWeb, list);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "EnumerateLists", new string[] { oWeb.Url, ex.Message });
            }
        }

        /// <summary>
        /// Writes the root web's lists first, then each subweb's lists. Each subweb returned by
        /// GetSubwebsForCurrentUser is disposed right after its lists are written, because those
        /// SPWeb objects are opened for this call.
        /// </summary>
        private void EnumerateSites(SPWeb oWeb)
        {
            try
            {
                EnumerateLists(oWeb);
                foreach (SPWeb item in oWeb.GetSubwebsForCurrentUser())
                {
                    EnumerateLists(item);
                    item.Dispose();
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "EnumerateSites", new string[] { oWeb.Url, ex.Message });
            }
        }

        /// <summary>
        /// A list without WorkflowStatus columns writes nothing. A list with them gets eight
        /// WebInfo elements, one per status, in the order of the loop below.
        /// </summary>
        private void GetListWorkflowStatus(SPWeb oWeb, SPList oList)
        {
            try
            {
                Hashtable htFields = new Hashtable();
                // This local shadows the static thisStatus field. Its starting value is always
                // replaced, because every i from 0 to 7 matches a case.
                SPWorkflowStatus thisStatus = SPWorkflowStatus.InProgress;
                GetListContentTypes(oList, ref htFields);
                if (htFields.Count > 0)
                {
                    // The fixed order sets the output order: Completed, In Progress, Not Started,
                    // Failed on Start (retrying), Error Occurred (retrying), Canceled, Error
                    // Occurred, Failed.
                    for (int i = 0; i <= 7; i++)
                    {
                        switch (i)
                        {
                            case 0:
                                thisStatus = SPWorkflowStatus.Completed;
                                break;
                            case 1:
                                thisStatus = SPWorkflowStatus.InProgress;
                                break;
                            case 2:
                                thisStatus = SPWorkflowStatus.NotStarted;
                                break;
                            case 3:
                                thisStatus = SPWorkflowStatus.FailedOnStartRetrying;
                                break;
                            case 4:
                                thisStatus = SPWorkflowStatus.ErrorOccurredRetrying;
                                break;
                            case 5:
                                thisStatus = SPWorkflowStatus.StoppedByUser;
                                break;
                            case 6:
                                thisStatus = SPWorkflowStatus.ErrorOccurred;
                                break;
                            case 7:
                                thisStatus = SPWorkflowStatus.FailedOnStart;
                                break;
                        }
                        // Besides returning the label, GetInformation sets the static thisStatus.
                        // MakeListItemsFilterQuery calls it again with the same status before
                        // building the query.
                        string stat = GetInformation(thisStatus);
                        GetListItemDetails(oWeb, oList, ref thisStatus, htFields, stat);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "GetListWorkflowStatus", new string[] { oList.Title, ex.Message });
            }
        }

        /// <summary>
        /// Collects every field of type WorkflowStatus, keyed by internal name with the title as
        /// value; only the keys are used downstream. If an internal name repeats, Hashtable.Add
        /// throws. The exception is logged, and the fields added before it stay in htFields.
        /// </summary>
        private void GetListContentTypes(SPList oList, ref Hashtable htFields)
        {
            try
            {
                foreach (SPField field in oList.Fields)
                {
                    if (field != null && field.Type == SPFieldType.WorkflowStatus)
                    {
                        htFields.Add(field.InternalName, field.Title);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "GetListWorkflowStatus", new string[] { oList.Title, ex.Message });
            }
        }

        /// <summary>
        /// Maps a status to its report label and sets the static thisStatus to the same status as
        /// an int. A status outside the switch, such as Approved or Rejected, returns an empty
        /// string and leaves the field unchanged. All eight statuses used by the loop are covered.
        /// </summary>
        private string GetInformation(SPWorkflowStatus sWorkflowStatus)
        {
            string stat = "";
            switch (sWorkflowStatus)
            {
                case SPWorkflowStatus.Completed:
                    stat = "Completed";
                    thisStatus = (int)SPWorkflowStatus.Completed;
                    break;
                case SPWorkflowStatus.InProgress:
                    stat = "In Progress";
                    thisStatus = (int)SPWorkflowStatus.InProgress;
                    break;
                case SPWorkflowStatus.NotStarted:
                    stat = "Not Started";
                    thisStatus = (int)SPWorkflowStatus.NotStarted;
                    break;
                case SPWorkflowStatus.FailedOnStart:
                    stat = "Failed";
                    thisStatus = (int)SPWorkflowStatus.FailedOnStart;
                    break;
                case SPWorkflowStatus.FailedOnStartRetrying:
                    stat = "Failed on Start (retrying)";
                    thisStatus = (int)SPWorkflowStatus.FailedOnStartRetrying;
                    break;
                case SPWorkflowStatus.ErrorOccurredRetrying:
                    stat = "Error Occurred (retrying)";
                    thisStatus = (int)SPWorkflowStatus.ErrorOccurredRetrying;
                    break;
                case SPWorkflowStatus.ErrorOccurred:
                    stat = "Error Occurred";
                    thisStatus = (int)SPWorkflowStatus.ErrorOccurred;
                    break;
                case SPWorkflowStatus.StoppedByUser:
                    stat = "Canceled";
                    thisStatus = (int)SPWorkflowStatus.StoppedByUser;
                    break;
            }
            return stat;
        }

        /// <summary>
        /// Each call writes a WebInfo element holding a ListInfo element; both are closed when
        /// the query and the loop succeed, and any left open by an exception are closed in the catch.
        /// </summary>
        private void GetListItemDetails(SPWeb oWeb, SPList oList, ref SPWorkflowStatus sWorkflowStatus, Hashtable htFields, [Optional] string stat)
        {
            int openElements = 0;
            try
            {
                // Built for one status at a time, so each call filters the list to items whose
                // workflow status columns hold that status.
                SPQuery spQuery = new SPQuery();
                string query = MakeListItemsFilterQuery(htFields, sWorkflowStatus);
                spQuery.Query = query;
                // RecursiveAll makes the query return items inside folders, and the folders
                // themselves, instead of only the list's top level.
                spQuery.ViewAttributes = "Scope=\"RecursiveAll\"";
                SPListItemCollection listItems = oList.GetItems(spQuery);
                MessageWriter.WriteStartElement("WebInfo");
                openElements++;
                XmlWriterExtensions.WriteElement(MessageWriter, "WebUrl", oWeb.Url);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebTitle", oWeb.Title);
                MessageWriter.WriteStartElement("ListInfo");
                openElements++;
                XmlWriterExtensions.WriteElement(MessageWriter, "BaseTemplate", oList.BaseTemplate.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "Name", oList.Title);
                // One WorkflowInfo is written per task of each workflow on each item. Items
                // without workflows, and workflows without tasks, add nothing, so a ListInfo can
                // end up holding only BaseTemplate and Name.
                foreach (SPListItem listItem in listItems)
                {
                    if (listItem.Workflows.Count > 0)
                    {
                        foreach (SPWorkflow workflow in listItem.Workflows)
                        {
                            foreach (SPWorkflowTask task in workflow.Tasks)
                            {
                                MessageWriter.WriteStartElement("WorkflowInfo");
                                openElements++;
                                // In a library the item's Name is written. In a list, files get
                                // their Title and folders their Name, and any other object type
                                // gets no ItemName element.
                                if (storageInspector.IsLibrary(oList))
                                {
                                    XmlWriterExtensions.WriteElement(MessageWriter, "ItemUrl", listItem.Url);
                                    XmlWriterExtensions.WriteElement(MessageWriter, "ItemName", listItem.Name);
                                }
                                else
                                {
                                    XmlWriterExtensions.WriteElement(MessageWriter, "ItemUrl", listItem.Url);
                                    if (listItem.FileSystemObjectType == SPFileSystemObjectType.File)
                                    {
                                        XmlWriterExtensions.WriteElement(MessageWriter, "ItemName", listItem.Title);
                                    }
                                    else if (listItem.FileSystemObjectType == SPFileSystemObjectType.Folder)
                                    {
                                        XmlWriterExtensions.WriteElement(MessageWriter, "ItemName", listItem.Name);
                                    }
                                }
                                // This is the label of the status the query filtered on, not a
                                // value read from the workflow itself.
                                XmlWriterExtensions.WriteElement(MessageWriter, "workflowStatus", stat);
                                XmlWriterExtensions.WriteElement(MessageWriter, "workflowName", workflow.ParentAssociation.Name);
                                var initiator = workflow.AuthorUser;
                                // Keeps the text between the first and second '|' when one is
                                // present. For example, "a|b|c" becomes "b". A string with no '|'
                                // is written whole.
                                string movem = initiator.ToString();
                                if (movem.Contains("|"))
                                    movem = initiator.ToString().Split('|')[1];
                                XmlWriterExtensions.WriteElement(MessageWriter, "initiator", movem);
                                // Created and Modified are converted from UTC to the time zone in
                                // the web's regional settings.
                                XmlWriterExtensions.WriteElement(MessageWriter, "startedOn", oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created));
                                XmlWriterExtensions.WriteElement(MessageWriter, "lastRun", oWeb.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified));
                                XmlWriterExtensions.WriteElement(MessageWriter, "taskTitle", task[1].ToString());
                                XmlWriterExtensions.WriteElement(MessageWriter, "taskStatus", task[5].ToString());
                                MessageWriter.WriteEndElement();
                                openElements--;
                            }

                        }
                    }
                }
                MessageWriter.WriteEndElement();
                MessageWriter.WriteEndElement();
                // Both WebInfo and ListInfo are now closed, so the counter is cleared and nothing
                // remains for the catch to close.
                openElements = 0;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "WriteListWorkflowStatusInfoIntoDB", new string[] { ex.Message });
                for (; openElements > 0; openElements--)
                    MessageWriter.WriteEndElement();
            }
        }

        #endregion

        #region Query Construction

        /// <summary>
        /// Returns a CAML Where clause matching items whose workflow status column equals the
        /// current status. For Completed, it also matches Approved and Rejected. For example, with
        /// one column A and In Progress, the result is Where containing a single Eq on A. With
        /// columns A and B, it is an Or of two such Eq elements.
        /// </summary>
        private string MakeListItemsFilterQuery(Hashtable htFields, SPWorkflowStatus sWorkflowStatus)
        {
            string strWhere = "";
            ArrayList lyField = new ArrayList();
            try
            {
                foreach (string sField in htFields.Keys)
                {
                    lyField.Add(sField);
                }

                // The return value is ignored. The call is made only so the static thisStatus
                // holds this status for the string building below and in MakeCAMLQuery.
                GetInformation(sWorkflowStatus);
                // Zero columns does not reach here from GetListWorkflowStatus, which requires at
                // least one workflow status column.
                if (lyField.Count == 1)
                {
                    if (thisStatus == (int)SPWorkflowStatus.Completed)
                    {
                        strWhere = "<Or><Or><Eq><FieldRef Name='" + lyField[0] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq>" + "<Eq><FieldRef Name='" + lyField[0] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Approved + "</Value></Eq></Or>" + "<Eq><FieldRef Name='" + lyField[0] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Rejected + "</Value></Eq></Or>";

                    }
                    else
                    {
                        strWhere = "<Eq><FieldRef Name='" + lyField[0] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq>";
                    }
                }
                else
                {
                    // MakeCAMLQuery replaces the column names in lyField with combined fragments,
                    // leaving the final condition at index 0.
                    MakeCAMLQuery(lyField);
                    strWhere = lyField[0].ToString();
                }
                strWhere = "<Where>" + strWhere + "</Where>";
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "MakeListItemsFilterQuery", new string[] { ex.Message });
            }
            finally
            {
                // The clause has already been copied into strWhere, so clearing the working list
                // does not affect the returned value.
                lyField.Clear();
            }
            return strWhere;
        }

        /// <summary>
        /// Pairs columns into two-operand Or elements, because a CAML Or takes exactly two
        /// conditions. An odd count repeats the last column. Tracing A, B, C: padding gives A, B,
        /// C, C; i = 2 yields Or(A, B) and i = 4 yields Or(C, C). MakeCAMLByRecursive then joins
        /// those two into one Or.
        /// </summary>
        private static void MakeCAMLQuery(ArrayList lyField)
        {
            ArrayList lyTemp = new ArrayList();
            int iMin = 0;
            string strOr = "";

            try
            {
                lyTemp.InsertRange(0, lyField);
                lyField.Clear();
                iMin = lyTemp.Count;

                if (iMin % 2 == 1)
                {
                    // Duplicating the last entry makes the count even, so every entry lands in a
                    // pair. A condition repeated inside an Or does not change the result.
                    lyTemp.Add(lyTemp[iMin - 1]);
                }
                iMin = lyTemp.Count;
                for (int i = 1; i <= iMin; i++)
                {
                    // At each even i, the entries at i - 2 and i - 1 form one pair, so n entries
                    // produce n / 2 fragments.
                    if (i % 2 == 0)
                    {
                        // For Completed, each column expands to an Or of Completed, Approved and
                        // Rejected, and the two columns' expansions are joined by an outer Or.
                        if (thisStatus == (int)SPWorkflowStatus.Completed)
                        {
                            strOr = "<Or><Or><Or><Eq><FieldRef Name='" + lyTemp[i - 2] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq>" + "<Eq><FieldRef Name='" + lyTemp[i - 2] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Approved + "</Value></Eq></Or>" + "<Eq><FieldRef Name='" + lyTemp[i - 2] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Rejected + "</Value></Eq></Or>" + "<Or><Or><Eq><FieldRef Name='" + lyTemp[i - 1] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq>" + "<Eq><FieldRef Name='" + lyTemp[i - 1] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Approved + "</Value></Eq></Or>" + "<Eq><FieldRef Name='" + lyTemp[i - 1] + "'/><Value Type='Int32'>" + (int)SPWorkflowStatus.Rejected + "</Value></Eq></Or></Or>";
                        }
                        else
                        {
                            strOr = "<Or><Eq><FieldRef Name='" + lyTemp[i - 2] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq>" + "<Eq><FieldRef Name='" + lyTemp[i - 1] + "'/><Value Type='Int32'>" + (int)thisStatus + "</Value></Eq></Or>";
                        }
                        lyField.Add(strOr);
                    }
                }
                if (lyField.Count > 1)
                {
                    MakeCAMLByRecursive(ref lyField);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "MakeCAMLQuery", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Repeats the halving on already-built fragments until one remains at index 0. For five
        /// fragments: padded to 6, halved to 3, padded to 4, halved to 2, then 1.
        /// </summary>
        private static void MakeCAMLByRecursive(ref ArrayList lyField)
        {
            ArrayList lyTemp = new ArrayList();
            int iMin = 0;
            string strOr = "";
            try
            {
                lyTemp.InsertRange(0, lyField);
                lyField.Clear();
                iMin = lyTemp.Count;

                if (iMin % 2 == 1)
                {
                    lyTemp.Add(lyTemp[iMin - 1]);
                }
                iMin = lyTemp.Count;
                for (int i = 1; i <= lyTemp.Count; i++)
                {
                    if (i % 2 == 0)
                    {
                        strOr = "<Or>" + lyTemp[i - 2] + lyTemp[i - 1] + "</Or>";
                        lyField.Add(strOr);
                    }
                }

                if (lyField.Count > 1)
                {
                    MakeCAMLByRecursive(ref lyField);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ListWorkflowStatusDataCollector", "MakeCAMLByRecursive", new string[] { ex.Message });
            }
        }

        #endregion

        #region Private Variables

        /// <summary>
        /// Static, so it is shared by every instance of this class and readable by the static
        /// MakeCAMLQuery. It holds, as an int, the status most recently set by GetInformation.
        /// </summary>
        private static int thisStatus = (int)SPWorkflowStatus.InProgress;
        #endregion
    }
}
