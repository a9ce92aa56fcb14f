/*
 * Applies or reports site-collection audit settings, depending on the manager's Category. For
 * "Audit", each URL in SiteUrls is opened as the requesting user, its audit mask is rebuilt from
 * the manager's option flags and its trimming settings are written; the URLs that went through are
 * then reported in one Data element. For "AuditSettings", the first URL's current mask is turned
 * into enum names by findFlag, grouped into eight booleans by BindSPSiteAuditConfig and reported
 * together with its trimming settings. Both paths write to the shared MessageWriter, then flush
 * and close it and rewind the message stream, so a run writes at most one Data element.
 */
#region ASSEMBLIES

using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using Reporting;
using Microsoft.Office.RecordsManagement.Reporting;
using AgentCore;

using System.IO;

#endregion

namespace DataCollection
{
    /// <summary>
    /// Collector that changes or reads audit configuration, driven by the Category, site URLs, user
    /// ID and audit options carried on the ReportRequestManager it is given.
    /// </summary>
    internal sealed class AuditSettingsUpdater : DataCollectorBase
    {
        /// <summary>
        /// Same manager that is passed to the base constructor; every audit option and URL read in
        /// this class goes through this field.
        /// </summary>
        private ReportRequestManager _manager;

        #region  --[ VARIABLES ]--[AuditSettingsUpdater / Internal]------

        /// <summary>
        /// User resolved from the manager's UserID for the URL being processed; its token opens the
        /// site whose settings are changed. It is overwritten for each URL.
        /// </summary>
        public SPUser _user;
        /// <summary>
        /// Comma-joined list of URLs whose audit settings were applied. It starts null, and
        /// concatenating null yields an empty string, so the first URL becomes the first entry; the
        /// trailing comma is trimmed in OnCollect.
        /// </summary>
        public string _auditUrl;
        #endregion

        #region  --[ CONSTRUCTORS ]--[AuditSettingsUpdater / Internal]----

        /// <summary>
        /// Registers under the collector name "AuditSettingsUpdater" and keeps the manager for the
        /// audit options.
        /// </summary>
        public AuditSettingsUpdater(ReportRequestManager manager) : base("AuditSettingsUpdater", manager)
        {
            this._manager = manager;
        }
        #endregion

        #region  --[ METHODS ]--[AuditSettingsUpdater / Internal]---------

        /// <summary>
        /// Returns true only when the "Audit" path finishes without an exception; the
        /// "AuditSettings" path and any other Category leave it false, and any other Category
        /// writes nothing at all.
        /// </summary>
        protected override bool OnCollect()
        {

            bool result = false;
            if (_manager.Category == "Audit")
            {
                try
                {
                    // Per-URL failures are swallowed inside GetSPSiteAuditFlags, so reaching the
                    // next line does not mean every URL was updated; only the URLs that succeeded
                    // appear in AuditUrl.
                    this.GetSPSiteAuditFlags();
                    // Removes the trailing separator, so "a,b," becomes "a,b". If no URL
                    // succeeded, _auditUrl is still null, Trim throws, and the catch block reports
                    // AuditSettingsFailed instead.
                    _auditUrl = _auditUrl.Trim(',');

                    //Load the response and save it as needed

                    this.MessageWriter.WriteStartElement("Data");

                    XmlWriterExtensions.WriteElement(this.MessageWriter, "Scope", "AuditSettingsSuccess");
                    XmlWriterExtensions.WriteElement(this.MessageWriter, "JobId", "0");
                    XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditUrl", _auditUrl);

                    this.MessageWriter.WriteEndElement();

                    result = true;
                }
                catch (Exception)
                {
                    // The failure record has the same shape as the success record and differs only
                    // in Scope; AuditUrl here may hold the URLs handled before the exception.
                    this.MessageWriter.WriteStartElement("Data");

                    XmlWriterExtensions.WriteElement(this.MessageWriter, "Scope", "AuditSettingsFailed");
                    XmlWriterExtensions.WriteElement(this.MessageWriter, "JobId", "0");
                    XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditUrl", _auditUrl);

                    this.MessageWriter.WriteEndElement();

                    result = false;
                }
                finally
                {

                    // Runs on both success and failure: closing the writer completes the message,
                    // and rewinding lets the caller read the stream from the start.
                    this.MessageWriter.Flush();

                    this.MessageWriter.Close();

                    this.Streams.MessageStream.Position = 0;

                    if (this._manager.ResultFile != null)
                    {
                        // The path is read while the result file object is still live, the object
                        // is then disposed, and the file is reopened by path as a new FileStream
                        // that goes to the broadcast callback only when one is set.
                        string file = this._manager.ResultFile.GetFilePath();
                        this._manager.ResultFile.Dispose();
                        FileStream fs = new FileStream(file, FileMode.Open);
                        if (this.BroadcastCallback != null)
                        {
                            this.BroadcastCallback.OnActivityLog(fs);
                        }
                    }
                }
            }
            else if (_manager.Category == "AuditSettings")
            {
                // Read-only path that reports the current settings of the first site URL; result
                // stays false here.
                this.GetSPSiteAuditConfigurations();
            }
            return result;
        }

        /// <summary>
        /// Turns a numeric audit mask into a comma-separated list of SPAuditMaskType names. The
        /// checks run from the largest single-bit member (Search, 8192) down to the smallest
        /// (CheckOut, 1), and each name whose value still fits is appended and subtracted. Because
        /// every member is a distinct power of two, this remainder test is the same as testing that
        /// bit. Example: 20 is Update (16) plus View (4); Update matches and leaves 4, then View
        /// matches and leaves 0, giving "Update, View". A mask of 0 yields an empty string.
        /// </summary>
        private string findFlag(double flagvalue)
        {
            string finalFlag = "";
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Search))
            {
                flagvalue -= Convert.ToDouble(SPAuditMaskType.Search);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Search) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Move))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Move);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Move) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Copy))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Copy);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Copy) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Workflow))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Workflow);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Workflow) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Undelete))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Undelete);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Undelete) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.SecurityChange))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.SecurityChange);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.SecurityChange) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.SchemaChange))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.SchemaChange);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.SchemaChange) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.ChildDelete))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.ChildDelete);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.ChildDelete) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.ProfileChange))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.ProfileChange);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.ProfileChange) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Update))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Update);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Update) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.Delete))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.Delete);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.Delete) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.View))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.View);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.View) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.CheckIn))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.CheckIn);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.CheckIn) + ", ";
            }
            if (flagvalue >= Convert.ToDouble(SPAuditMaskType.CheckOut))
            {
                flagvalue = flagvalue - Convert.ToDouble(SPAuditMaskType.CheckOut);
                finalFlag = finalFlag + Convert.ToString(SPAuditMaskType.CheckOut) + ", ";
            }
            
            // Drops the separator after the last name; skipped when no name matched.
            if (finalFlag.EndsWith(", "))
            {
                finalFlag = finalFlag.Remove(finalFlag.Length - 2);
            }
            return finalFlag;
        }

        /// <summary>
        /// Opens the first configured URL, reads its audit flags and passes their names to
        /// BindSPSiteAuditConfig. Any exception, including one from the SPSite constructor, is
        /// swallowed here, and in that case nothing is written to the message writer.
        /// </summary>
        private void GetSPSiteAuditConfigurations()
        {
            try
            {
                SPSite chosenSite = new SPSite(_manager.SiteUrls.FirstOrDefault());
                string auditFlag;

                // The flags are cast through uint before widening to double, so a mask with the
                // top bit set (negative as an int) becomes a large positive number; every test in
                // findFlag then passes and all fourteen names are listed.
                double audittype =Convert.ToDouble(unchecked((uint)chosenSite.Audit.AuditFlags));
                auditFlag = findFlag(audittype);
                BindSPSiteAuditConfig(chosenSite, auditFlag);
            }
            catch (Exception exCode) { }
        }

        /// <summary>
        /// Maps the names from findFlag onto eight grouped check values and writes them, with the
        /// site's trimming settings, as one Data element. Matching is by substring: "ChildDelete"
        /// also contains "Delete", which has no effect because both feed CheckDelete. SchemaChange
        /// and Workflow names feed no output value, and CheckEditContent reflects ProfileChange
        /// only.
        /// </summary>
        private void BindSPSiteAuditConfig(SPSite chosenSite, string auditList)
        {
            try
            {

                bool checked1 = false;
                bool checked2 = false;
                bool checked3 = false;
                bool checked4 = false;
                bool checked5 = false;

                bool checked6 = false;
                bool checked7 = false;
                bool checked8 = false;


                if (auditList.Contains(Convert.ToString(SPAuditMaskType.Search)))
                {
                    checked1 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.Move)) ||
                    auditList.Contains(Convert.ToString(SPAuditMaskType.Copy)))
                {
                    checked2 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.Undelete)) ||
                    auditList.Contains(Convert.ToString(SPAuditMaskType.ChildDelete)) ||
                    auditList.Contains(Convert.ToString(SPAuditMaskType.Delete)))
                {
                    checked3 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.SecurityChange)))
                {
                    checked4 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.ProfileChange)))
                {
                    checked5 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.Update)))
                {
                    checked6 = true;
                }

                if (auditList.Contains(Convert.ToString(SPAuditMaskType.View)))
                {
                    checked7 = true;
                }


                if (auditList.Contains(Convert.ToString(SPAuditMaskType.CheckIn)) ||
                    auditList.Contains(Convert.ToString(SPAuditMaskType.CheckOut)))
                {
                    checked8 = true;
                }

                // JobId is fixed to "0" and the AuditUrl is the first configured URL; Scope is
                // written last, after the settings.
                this.MessageWriter.WriteStartElement("Data");

                XmlWriterExtensions.WriteElement(this.MessageWriter, "JobId", "0");

                XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditUrl", _manager.SiteUrls.FirstOrDefault());

                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckSearch", checked1);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckCopy", checked2);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckDelete", checked3);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckPermission", checked4);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckEditContent", checked5);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckEdit", checked6);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckView", checked7);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "CheckCheckIn", checked8);



                // The trim switch and retention come straight from the site; the storage location
                // is looked up through AuditLogTrimmingReportCallout for the same site.
                XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditLogTrim", chosenSite.TrimAuditLog);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditLogRetention", chosenSite.AuditLogTrimmingRetention);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "AuditLogLocation", AuditLogTrimmingReportCallout.GetAuditReportStorageLocationUrl(chosenSite));


                XmlWriterExtensions.WriteElement(this.MessageWriter, "Scope", "ConfigAuditSettingsSuccess");

                this.MessageWriter.WriteEndElement();
                return;
            }
            catch (Exception ex)
            {
                // On an exception nothing more is written, but the finally block still flushes and
                // closes the writer and rewinds the stream.
                return;
            }
            finally
            {
                this.MessageWriter.Flush();

                this.MessageWriter.Close();

                this.Streams.MessageStream.Position = 0;
            }
        }


        /// <summary>
        /// Applies the requested audit settings to each URL in SiteUrls in turn, and appends a URL
        /// to _auditUrl only after both Flags and TrimAuditLogs succeed for it. An exception for
        /// one URL skips the rest of that URL's steps and moves on to the next.
        /// </summary>
        private void GetSPSiteAuditFlags()
        {
            foreach (string url in _manager.SiteUrls)
            {
                try
                {
                    // This first SPSite is opened in the current context only to look up the user
                    // by UserID in the root web; both the site and the web are disposed before any
                    // change is made.
                    using (SPSite oSite = new SPSite(url))
                    {
                        using (SPWeb oWeb = oSite.OpenWeb())
                        {
                            _user = oWeb.AllUsers.GetByID(Convert.ToInt32(this._manager.UserID));
                        }
                    }

                    // Reopening the site with the user's token makes the audit and trimming
                    // changes under that user's identity. If UserID does not convert to an int or
                    // the lookup throws, this URL is skipped.
                    SPSite chosenSite = new SPSite(url, _user.UserToken);

                    SPAudit auditObject = chosenSite.Audit;

                    //Apply the chosen audit flags
                    Flags(auditObject);

                    //Set Site Collection audit settings
                    TrimAuditLogs(chosenSite);

                    // Example: if URLs a and b both succeed, this leaves "a,b,".
                    _auditUrl = _auditUrl + url + ",";

                }
                catch (Exception exCode)
                {

                }

            }
        }


        /// <summary>
        /// Copies the manager's trimming options onto the site. With trimming on, a positive
        /// AuditLogRetention is used as is, and zero or a negative value is stored as 0. The
        /// storage location changes only when a non-empty one is given; otherwise the current
        /// location stays. With trimming off, retention is also reset to 0.
        /// </summary>
        private void TrimAuditLogs(SPSite chosenSite)
        {
            if (_manager.TrimAuditLog == true)
            {
                //set audit trimming setting 
                chosenSite.TrimAuditLog = true;

                //set audit trimming retention
                if (_manager.AuditLogRetention > 0)
                {
                    chosenSite.AuditLogTrimmingRetention = _manager.AuditLogRetention;
                }
                else
                {
                    chosenSite.AuditLogTrimmingRetention = 0;
                }

                //update Audit log location
                if (!string.IsNullOrEmpty(_manager.AuditLogLocation))
                {
                    AuditLogTrimmingReportCallout.SetAuditReportStorageLocation(chosenSite, _manager.AuditLogLocation);
                }
            }
            else
            {
                chosenSite.TrimAuditLog = false;
                chosenSite.AuditLogTrimmingRetention = 0;
            }
        }


        /// <summary>
        /// Builds the site's audit mask from the manager's options and saves it. The mask starts at
        /// 0 unless KeepExistingAuditFlags is set, in which case it starts from the current flags.
        /// The options can only add bits, so without keeping, every event that is not selected is
        /// switched off. Example: AuditView and AuditDelete alone, without keeping, give View |
        /// Delete | Undelete. A null audit object leaves the site unchanged.
        /// </summary>
        private void Flags(SPAudit chosenAudit)
        {
            SPAuditMaskType maskValue = new SPAuditMaskType();

            if (chosenAudit != null)
            {
                if (_manager.KeepExistingAuditFlags == true)
                {
                    maskValue = chosenAudit.AuditFlags;
                }

                if (_manager.AuditView == true)
                {
                    maskValue = maskValue | SPAuditMaskType.View;
                }
                if (_manager.AuditEdit == true)
                {
                    maskValue = maskValue | SPAuditMaskType.Update;
                }
                if (_manager.AuditCheckInOut == true)
                {
                    maskValue = maskValue | SPAuditMaskType.CheckIn;
                    maskValue = maskValue | SPAuditMaskType.CheckOut;
                }
                if (_manager.AuditMoveCopy == true)
                {
                    maskValue = maskValue | SPAuditMaskType.Copy;
                    maskValue = maskValue | SPAuditMaskType.Move;
                }
                if (_manager.AuditDelete == true)
                {
                    maskValue = maskValue | SPAuditMaskType.Delete;
                    maskValue = maskValue | SPAuditMaskType.Undelete;
                }
                // Several options set two bits; this one adds both ProfileChange and SchemaChange.
                if (_manager.AuditEditContent == true)
                {
                    maskValue = maskValue | SPAuditMaskType.ProfileChange;
                    maskValue = maskValue | SPAuditMaskType.SchemaChange;
                }
                if (_manager.AuditSearch == true)
                {
                    maskValue = maskValue | SPAuditMaskType.Search;
                }
                if (_manager.AuditPermission == true)
                {
                    maskValue = maskValue | SPAuditMaskType.SecurityChange;
                }

                chosenAudit.AuditFlags = maskValue;
                // Update saves the assigned mask to the site's audit settings.
                chosenAudit.Update();
            }
        }

        #endregion
    }
}
