/*
 * Turns auditing on for SharePoint sites or reads a site's audit settings back, depending on the
 * settings category, and reports the outcome as a Data element in the shared XML writer. For
 * "Audit", OnCollect runs GetWebs. For each URL in AuditUrls, GetWebs reopens the site as the
 * configured user and has SetAuditSettings build and save a new audit mask from the Check*
 * options; the URLs that succeed are joined into _auditUrl. For "AuditSettings", GetAuditSettings
 * reads the mask of the first URL, GetAuditingFlagsString turns it into names, and
 * PublishAuditSettings maps those names back onto the same Check* options. Each path finishes by
 * flushing and closing the writer and rewinding the message stream to position zero.
 */
namespace Collectors
{
    using Infrastructure;
    using Microsoft.SharePoint;
    using System;
    using System.IO;
    using System.Linq;

    internal sealed partial class AuditSettingsUpdater : DataCollectorBase
    {
        /// <summary>
        /// Keeps the settings in _manager, which every method here reads for the category, URLs,
        /// user ID and audit options.
        /// </summary>
        public AuditSettingsUpdater(CollectorSettings manager) : base("AuditSettingsUpdater", manager)
        {
            _manager = manager;
        }

        /// <summary>
        /// Dispatches on _manager.Category, and any other category writes nothing and returns
        /// false. Only the "Audit" path can return true; the "AuditSettings" path returns false
        /// whatever it publishes.
        /// </summary>
        protected override bool OnCollect()
        {
            bool result = false;

            if (_manager.Category == "Audit")
            {
                try
                {
                    // GetWebs catches failures per URL, so a URL that fails is left out of
                    // _auditUrl rather than sending control to the failure branch below.
                    GetWebs();
                    // Each successful URL was appended with a trailing comma; trimming commas from
                    // both ends turns "a,b," into "a,b".
                    _auditUrl = _auditUrl.Trim(new char[] { ',' });
                    legacyXmlWriter.WriteStartElement("Data");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "Scope", "AuditSettingsSuccess");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "JobId", "0");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "AuditUrl", _auditUrl);
                    legacyXmlWriter.WriteEndElement();
                    result = true;
                }
                catch (Exception)
                {
                    // Writes the same elements as the success case, differing only in Scope.
                    // AuditUrl holds the URLs appended before the exception, and keeps its
                    // trailing comma if the exception came before the Trim.
                    legacyXmlWriter.WriteStartElement("Data");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "Scope", "AuditSettingsFailed");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "JobId", "0");
                    XmlElementWriter.WriteElement<string>(legacyXmlWriter, "AuditUrl", _auditUrl);
                    legacyXmlWriter.WriteEndElement();
                    result = false;
                }
                finally
                {
                    // Runs on both outcomes: flushes and closes the writer, then rewinds the
                    // underlying message stream to its start so it is read from the first byte.
                    legacyXmlWriter.Flush();
                    legacyXmlWriter.Close();
                    legacyMemoryStream.MessageStream.Position = 0L;

                    if (_manager.AuditActivityLog != null)
                    {
                        // The log path is read before the log object is disposed, because the
                        // object is not used after Dispose. The file is then reopened by path and
                        // passed as a stream to the handler, if one is attached.
                        string path = _manager.AuditActivityLog.GetLogFilePath();
                        _manager.AuditActivityLog.Dispose();


                        FileStream sdata = new FileStream(path, FileMode.Open);
                        if (_handleActivityLog != null)
                        {
                            _handleActivityLog.OnActivityLog(sdata);
                        }
                    }
                }
            }
            else if (_manager.Category == "AuditSettings")
            {
                GetAuditSettings();
            }
            return result;
        }


        /// <summary>
        /// Converts an audit mask into a comma-separated list of names. It walks the known flags
        /// from Search down to CheckOut and subtracts each one whose value still fits in the
        /// remainder, which works as a bit test because these SPAuditMaskType flags are distinct
        /// powers of two checked from largest to smallest. Names come out in that order, and a mask
        /// of zero gives an empty string. Example: a mask holding only Update and View passes the
        /// Update check, drops to the View value, passes the View check and ends at zero, giving
        /// "Update, View".
        /// </summary>
        private string GetAuditingFlagsString(double intFlags)
        {
            string result = string.Empty;

            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Search))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Search);
                result += Convert.ToString(SPAuditMaskType.Search) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Move))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Move);
                result += Convert.ToString(SPAuditMaskType.Move) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Copy))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Copy);
                result += Convert.ToString(SPAuditMaskType.Copy) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Workflow))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Workflow);
                result += Convert.ToString(SPAuditMaskType.Workflow) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Undelete))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Undelete);
                result += Convert.ToString(SPAuditMaskType.Undelete) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.SecurityChange))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.SecurityChange);
                result += Convert.ToString(SPAuditMaskType.SecurityChange) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.SchemaChange))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.SchemaChange);
                result += Convert.ToString(SPAuditMaskType.SchemaChange) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.ChildDelete))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.ChildDelete);
                result += Convert.ToString(SPAuditMaskType.ChildDelete) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.ProfileChange))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.ProfileChange);
                result += Convert.ToString(SPAuditMaskType.ProfileChange) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Update))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Update);
                result += Convert.ToString(SPAuditMaskType.Update) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.Delete))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.Delete);
                result += Convert.ToString(SPAuditMaskType.Delete) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.View))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.View);
                result += Convert.ToString(SPAuditMaskType.View) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.CheckIn))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.CheckIn);
                result += Convert.ToString(SPAuditMaskType.CheckIn) + ", ";
            }
            if (intFlags >= Convert.ToDouble(SPAuditMaskType.CheckOut))
            {
                intFlags -= Convert.ToDouble(SPAuditMaskType.CheckOut);
                result += Convert.ToString(SPAuditMaskType.CheckOut) + ", ";
            }
            // Cuts the ", " left by the last matched name; with no match the string is empty and
            // stays unchanged.
            if (result.EndsWith(", "))
            {
                result = result.Remove(result.Length - 2);
            }

            return result;
        }

        /// <summary>
        /// Reads and publishes the audit mask of the first URL in AuditUrls only. Any exception,
        /// including one from opening that site, is swallowed, and in that case no Data element is
        /// written.
        /// </summary>
        private void GetAuditSettings()
        {
            try
            {
                SPSite spSite = new SPSite(_manager.AuditUrls.FirstOrDefault());
                SPAudit sPAudit = spSite.Audit;
                string auditFlagsString = string.Empty;
                // The unchecked cast reads the mask's bits as an unsigned number, so the double
                // passed on is never negative.
                double intFlags = Convert.ToDouble(unchecked((uint)sPAudit.AuditFlags));
                auditFlagsString = GetAuditingFlagsString(intFlags);
                PublishAuditSettings(spSite, auditFlagsString);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Maps flag names back onto the eight options that SetAuditSettings reads, grouping flags
        /// the same way: Move or Copy sets CheckCopy, CheckIn or CheckOut sets CheckCheckIn, and
        /// Undelete, ChildDelete or Delete sets CheckDelete. Matching is by substring, so "Delete"
        /// is also found inside "ChildDelete" and "Undelete", and all three lead to CheckDelete.
        /// CheckEditContent is read from ProfileChange alone, while SetAuditSettings writes
        /// SchemaChange together with it.
        /// </summary>
        private void PublishAuditSettings(SPSite spSite, string auditFlagsString)
        {
            try
            {
                bool _blnCheckSearch = false;
                bool _blnCheckCopy = false;
                bool _blnCheckPermission = false;
                bool _blnCheckDelete = false;
                bool _blnCheckEditContent = false;
                bool _blnCheckEdit = false;
                bool _blnCheckView = false;
                bool _blnCheckCheckIn = false;

                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Search)))
                {
                    _blnCheckSearch = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Move)) || auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Copy)))
                {
                    _blnCheckCopy = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Undelete)) || auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.ChildDelete)) || auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Delete)))
                {
                    _blnCheckDelete = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.SecurityChange)))
                {
                    _blnCheckPermission = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.ProfileChange)))
                {
                    _blnCheckEditContent = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.Update)))
                {
                    _blnCheckEdit = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.View)))
                {
                    _blnCheckView = true;
                }
                if (auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.CheckIn)) || auditFlagsString.Contains(Convert.ToString(SPAuditMaskType.CheckOut)))
                {
                    _blnCheckCheckIn = true;
                }

                legacyXmlWriter.WriteStartElement("Data");

                XmlElementWriter.WriteElement<string>(legacyXmlWriter, "JobId", "0");
                // Names the same first URL whose flags were read in GetAuditSettings.
                XmlElementWriter.WriteElement<string>(legacyXmlWriter, "AuditUrl", _manager.AuditUrls.FirstOrDefault());
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckSearch", _blnCheckSearch);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckCopy", _blnCheckCopy);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckDelete", _blnCheckDelete);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckPermission", _blnCheckPermission);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckEditContent", _blnCheckEditContent);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckEdit", _blnCheckEdit);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckView", _blnCheckView);
                XmlElementWriter.WriteElement(legacyXmlWriter, "CheckCheckIn", _blnCheckCheckIn);
                XmlElementWriter.WriteElement<string>(legacyXmlWriter, "Scope", "ConfigAuditSettingsSuccess");
                legacyXmlWriter.WriteEndElement();
            }
            catch (Exception)
            {
            }
            finally
            {
                // The writer is closed and the stream rewound even if building the element threw.
                legacyXmlWriter.Flush();
                legacyXmlWriter.Close();
                legacyMemoryStream.MessageStream.Position = 0L;
            }
        }


        /// <summary>
        /// Applies the audit options to every URL in AuditUrls in turn. For each URL it opens the
        /// site and looks up, in the root web's AllUsers, the user whose ID is _manager.UserID. It
        /// then reopens the site with that user's token so the change is made as that user. An
        /// exception for one URL skips only that URL, and the loop goes on to the next.
        /// </summary>
        private void GetWebs()
        {
            foreach (string url in _manager.AuditUrls)
            {
                try
                {
                    using (SPSite site = new SPSite(url))
                    {
                        using (SPWeb rootWeb = site.OpenWeb())
                        {
                            // UserID is converted to int here; a value that cannot be converted
                            // throws and skips this URL.
                            user = rootWeb.AllUsers.GetByID(Convert.ToInt32(_manager.UserID));
                        }
                    }

                    SPSite spSite = new SPSite(url, user.UserToken);
                    SPAudit _spAudit = spSite.Audit;
                    SetAuditSettings(_spAudit);
                    UpdateAuditSettings(spSite);
                    // Appended only after SetAuditSettings and UpdateAuditSettings return, so the
                    // list names only URLs whose settings were saved.
                    _auditUrl += url + ",";
                }

                catch (Exception)
                {
                }
            }
        }

        private void UpdateAuditSettings(SPSite spSite)
        {
        }

        /// <summary>
        /// Builds the new mask from nothing, or from the current flags when RetainAuditSettings is
        /// set, then ORs in the flags for each enabled option; several options add two flags.
        /// Example: with retain off, CheckView and CheckCopy on and the rest off, the result is
        /// View | Copy | Move, and every other event stops being audited. A null audit object
        /// changes nothing.
        /// </summary>
        private void SetAuditSettings(SPAudit _spAudit)
        {
            SPAuditMaskType _auditEvents = 0;

            if (_spAudit != null)
            {
                if (_manager.RetainAuditSettings == true)
                {
                    _auditEvents = _spAudit.AuditFlags;
                }
                if (_manager.CheckView == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.View;
                }
                if (_manager.CheckEdit == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.Update;
                }
                if (_manager.CheckCheckIn == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.CheckIn;
                    _auditEvents = _auditEvents | SPAuditMaskType.CheckOut;
                }
                if (_manager.CheckCopy == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.Copy;
                    _auditEvents = _auditEvents | SPAuditMaskType.Move;
                }
                if (_manager.CheckDelete == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.Delete;
                    _auditEvents = _auditEvents | SPAuditMaskType.Undelete;
                }
                if (_manager.CheckEditContent == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.ProfileChange;
                    _auditEvents = _auditEvents | SPAuditMaskType.SchemaChange;
                }
                if (_manager.CheckSearch == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.Search;
                }
                if (_manager.CheckPermission == true)
                {
                    _auditEvents = _auditEvents | SPAuditMaskType.SecurityChange;
                }
                // The assigned mask is persisted only by the Update call that follows.
                _spAudit.AuditFlags = _auditEvents;
                _spAudit.Update();

            }
        }
    }
}
