/*
 * Writes a snapshot of the local SharePoint farm's configuration as XML through the base
 * collector's writer, and reports progress as it goes. OnCollect opens the Data and Farm elements
 * and writes the farm-level values. Then, depending on the request's configuration areas, it calls
 * one helper each for servers, services (with their timer job definitions), farm solutions and
 * feature definitions. Each helper opens its own wrapper element and closes the elements it opens
 * in finally blocks, so a failing item is logged and skipped while the nesting stays paired. When
 * collection ends, the writer is flushed and closed and the message stream is rewound.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using ReportCollection;

namespace Collectors
{
    /// <summary>
    /// The private Get methods write into whatever element OnCollect currently has open. They share
    /// the writer and the two loop-item fields below.
    /// </summary>
    class FarmDataCollector : CollectorBase
    {
        /// <summary>
        /// Set by GetServerInformation to the server being written, so
        /// CacheHostApproachingThrottlingThresholdPercentage reads the current loop item. It stays
        /// null until that loop runs.
        /// </summary>
        private SPServer _spserver;
        /// <summary>
        /// Set by GetFeatureDefinitions to the feature definition being written, and backs
        /// CompatibilityLevel in the same way.
        /// </summary>
        private SPFeatureDefinition _spfeaturedefinition;
        #region "Property Definitions"
        #region "SPServer"
        /// <summary>
        /// Reads from _spserver, so it is meaningful only inside GetServerInformation's loop. Read
        /// before the first assignment, the null field makes it throw NullReferenceException.
        /// </summary>
        public uint? CacheHostApproachingThrottlingThresholdPercentage
        {
            get { return _spserver.CacheHostApproachingThrottlingThresholdPercentage; }
        }
        #endregion
        #region "SPFeatureDefinition"
        /// <summary>
        /// Reads from _spfeaturedefinition, so it is valid only within GetFeatureDefinitions' loop.
        /// When the value is null, the ToString call there produces an empty string and so an empty
        /// CompatibilityLevel element.
        /// </summary>
        public int? CompatibilityLevel
        {
            get { return _spfeaturedefinition.CompatibilityLevel; }
        }
        #endregion
        #endregion

        /// <summary>
        /// Passes the collector name and request to the base class and keeps the request in _task,
        /// from which OnCollect reads TotalCount, TaskId and ConfigurationArea.
        /// </summary>
        internal FarmDataCollector(ReportRequestManager task)
            : base("FarmDataCollector", task)
        {
            _task = task;
        }

        /// <summary>
        /// Returns the result of the last section helper that ran, not a combination of all of
        /// them. If servers fail but feature definitions succeed, the result is true. If no
        /// optional area is selected, it stays false. An exception anywhere in the body is logged,
        /// and the writer is still closed.
        /// </summary>
        protected override bool OnCollect()
        {
            bool status = false;
            // The farm of the machine the collector runs on. Every section reads its collection
            // from this object.
            SPFarm spfarm = SPFarm.Local;
            try
            {
                // Declared without values; each is assigned only inside the section that uses it.
                SPServerCollection spservers;
                SPServiceCollection spservices;
                SPSolutionCollection spsolutions;
                SPFeatureDefinitionCollection spfeaturedefinitions;

                //Calcualte Percentage
                float pre_prec = (float)_task.TotalCount / 5 / (float)_task.TotalCount * 100;
                // pre_prec is one fifth of the progress range, in percent. TotalCount / 5 /
                // TotalCount * 100 cancels to 20 for any nonzero TotalCount: for 50, 50 / 5 = 10,
                // 10 / 50 = 0.2, times 100 = 20. total grows by that step before each of the five
                // sections, skipped ones included, so it reads 20, 40, 60, 80 and 100. With a
                // TotalCount of 0, the float division gives NaN.
                float total = 0;

                _writer.WriteStartElement("Data");
                // Records the scope of the collected data as Farm at the top of the Data element.
                XmlWriterHelper.WriteElement(_writer, "Scope", "Farm");

                //Collect Farm
                total += pre_prec;
                _writer.WriteStartElement("Farm");
                // Farm values are written on every run, before any area check; the success flag
                // this returns is not used.
                GetFarmInformation(spfarm);
                // Progress is sent after the section finishes, with the running percentage and the
                // total count converted to strings.
                SendProcessStatus("Collecting Farm configuration settings...", total.ToString(), _task.TotalCount.ToString(), _task.TaskId);

                //Collect Servers
                total += pre_prec;
                // "Full" selects every section; otherwise each section needs its own area name in
                // ConfigurationArea. The same test guards the remaining three sections.
                if (_task.ConfigurationArea.Contains("Full") || _task.ConfigurationArea.Contains("Servers"))
                {
                    spservers = spfarm.Servers;
                    // Each section overwrites status, which is why the return value reflects only
                    // the last section that ran.
                    status = GetServerInformation(spservers);
                    SendProcessStatus("Collecting server's in farm...", total.ToString(), _task.TotalCount.ToString(), _task.TaskId);
                }

                //Collecting Services
                total += pre_prec;
                if (_task.ConfigurationArea.Contains("Full") || _task.ConfigurationArea.Contains("Services"))
                {
                    spservices = spfarm.Services;
                    status = GetServicesInformation(spservices);
                    SendProcessStatus("Collecting service's in farm...", total.ToString(), _task.TotalCount.ToString(), _task.TaskId);
                }

                //Collecting Solutions
                total += pre_prec;
                if (_task.ConfigurationArea.Contains("Full") || _task.ConfigurationArea.Contains("FarmSolutions"))
                {
                    spsolutions = spfarm.Solutions;
                    status = GetSolutionInformation(spsolutions);
                    SendProcessStatus("Collecting solution's in farm...", total.ToString(), _task.TotalCount.ToString(), _task.TaskId);
                }

                //Collecting Feature Definitions
                total += pre_prec;
                if (_task.ConfigurationArea.Contains("Full") || _task.ConfigurationArea.Contains("FeatureDefinitions"))
                {
                    spfeaturedefinitions = spfarm.FeatureDefinitions;
                    status = GetFeatureDefinitions(spfeaturedefinitions);
                    SendProcessStatus("Collecting feature's in farm...", total.ToString(), _task.TotalCount.ToString(), _task.TaskId);
                }

                // Closes the most recently opened element, Farm, so all section wrappers written
                // above sit inside Farm.
                _writer.WriteEndElement();
            }
            catch (System.Exception ex)
            {
                // Only the exception message is logged. Sections already written stay in the
                // output, and the finally block below still runs.
                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                // Flushes buffered output before closing, so nothing written above is lost on
                // close.
                _writer.Flush();
                _writer.Close();
                // Rewinds the message stream so the next reader starts at the first byte rather
                // than at the end where writing stopped.
                _parameters.MessageStream.Position = 0;
            }

            return status;
        }

        #region "Configuration**"
        /// <summary>
        /// Writes one FeatureDefinition element per definition. Returns true only when the whole
        /// collection was enumerated. A failure on a single definition is logged inside the loop
        /// and does not change the result, while a failure during enumeration leaves it false. Null
        /// input writes nothing and returns false.
        /// </summary>
        private bool GetFeatureDefinitions(SPFeatureDefinitionCollection spfeaturedefinitions)
        {
            bool processed = false;
            if (spfeaturedefinitions != null)
            {
                try
                {
                    _writer.WriteStartElement("FeatureDefinitions");

                    // Built once before the loop from GetLocaleId, so titles and descriptions come
                    // in the server language, or in the thread UI language when that lookup fails.
                    var culture = new CultureInfo(this.GetLocaleId());
                    foreach (SPFeatureDefinition spfeature in spfeaturedefinitions)
                    {
                        // Must be assigned before CompatibilityLevel is read below, because that
                        // property reads this field.
                        _spfeaturedefinition = spfeature;
                        _writer.WriteStartElement("FeatureDefinition");
                        // If any value throws, the rest of this definition's values are skipped,
                        // which leaves a partial element, and the loop moves on.
                        try
                        {
                            XmlWriterHelper.WriteElement(_writer, "ActivateOnDefault", spfeature.ActivateOnDefault.ToString());
                            XmlWriterHelper.WriteElement(_writer, "AlwaysForceInstall", spfeature.AlwaysForceInstall.ToString());
                            XmlWriterHelper.WriteElement(_writer, "AutoActivateInCentralAdmin", spfeature.AutoActivateInCentralAdmin.ToString());
                            XmlWriterHelper.WriteElement(_writer, "CompatibilityLevel", this.CompatibilityLevel.ToString());
                            XmlWriterHelper.WriteElement(_writer, "DefaultResourceFile", spfeature.DefaultResourceFile);
                            XmlWriterHelper.WriteElement(_writer, "DisplayName", spfeature.DisplayName);
                            XmlWriterHelper.WriteElement(_writer, "Description", spfeature.GetDescription(culture));
                            XmlWriterHelper.WriteElement(_writer, "Hidden", spfeature.Hidden.ToString());
                            XmlWriterHelper.WriteElement(_writer, "Id", spfeature.Id.ToString());
                            XmlWriterHelper.WriteElement(_writer, "Name", spfeature.GetTitle(culture));
                            XmlWriterHelper.WriteElement(_writer, "ReceiverAssembly", spfeature.ReceiverAssembly);
                            XmlWriterHelper.WriteElement(_writer, "ReceiverClass", spfeature.ReceiverClass);
                            // Concatenating with "" gives the value's string form, and an empty
                            // string rather than an exception when the value is null.
                            XmlWriterHelper.WriteElement(_writer, "Scope", spfeature.Scope + "");
                            XmlWriterHelper.WriteElement(_writer, "Status", spfeature.Status + "");
                            XmlWriterHelper.WriteElement(_writer, "TypeName", spfeature.TypeName);
                            XmlWriterHelper.WriteElement(_writer, "Version", spfeature.Version.ToString());
                        }
                        catch (System.Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect FeatureDefinition data", ex.Message);
                        }
                        finally
                        {

                            // In finally so the element is closed even after a failure, keeping
                            // each start paired with an end.
                            _writer.WriteEndElement(); //FeatureDefinition
                        }
                    }
                    processed = true;
                }
                catch (System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Enumerating FeatureDefinitions", ex.Message);
                }
                finally
                {
                    // Closed in finally so the wrapper ends even when enumeration throws partway,
                    // and OnCollect keeps writing into balanced XML.
                    _writer.WriteEndElement(); //FeatureDefinitions
                }
            }
            return processed;
        }

        /// <summary>
        /// Writes one Solution element per farm solution. It follows the same result rules as
        /// GetFeatureDefinitions: true once enumeration completes, false for null input or an
        /// enumeration failure.
        /// </summary>
        private bool GetSolutionInformation(SPSolutionCollection spsolutions)
        {
            bool processed = false;
            if (spsolutions != null)
            {
                try
                {
                    _writer.WriteStartElement("Solutions");
                    List<string> tempserver;
                    foreach (SPSolution solution in spsolutions)
                    {
                        // Opened outside the try, so the finally's end element always has a
                        // matching start.
                        _writer.WriteStartElement("Solution");
                        try
                        {
                            XmlWriterHelper.WriteElement(_writer, "Deployed", solution.Deployed);
                            // A null DeployedServers gives an empty count rather than 0, so "no
                            // data" and "zero servers" stay distinguishable.
                            XmlWriterHelper.WriteElement(_writer, "DeployedServersCount", (solution.DeployedServers != null) ? Convert.ToString(solution.DeployedServers.Count) : "");
                            // Created fresh for each solution, so names from one solution never
                            // carry into the next.
                            tempserver = new List<string>();
                            if (solution.DeployedServers != null)
                            {
                                foreach (SPServer spserver in solution.DeployedServers)
                                {
                                    tempserver.Add(spserver.DisplayName);
                                }
                                // Joins all collected display names with commas; for example, two
                                // servers named App1 and Web1 give "App1,Web1". Start 0 with count
                                // tempserver.Count covers the whole array.
                                XmlWriterHelper.WriteElement(_writer, "DeployedServers", string.Join(",", tempserver.ToArray(), 0, tempserver.Count));
                            }
                            else
                            {
                                // Written with an empty value so every Solution keeps the same set
                                // of child elements.
                                XmlWriterHelper.WriteElement(_writer, "DeployedServers", "");
                            }
                            XmlWriterHelper.WriteElement(_writer, "DisplayName", solution.DisplayName);
                            XmlWriterHelper.WriteElement(_writer, "Id", solution.Id.ToString());
                            XmlWriterHelper.WriteElement(_writer, "IsWebPartPackage", solution.IsWebPartPackage.ToString());
                            XmlWriterHelper.WriteElement(_writer, "JobExists", solution.JobExists.ToString());
                            XmlWriterHelper.WriteElement(_writer, "LanguagePacksCount", (solution.LanguagePacks != null) ? Convert.ToString(solution.LanguagePacks.Count) : "");
                            XmlWriterHelper.WriteElement(_writer, "LastOperationDetails", solution.LastOperationDetails);
                            XmlWriterHelper.WriteElement(_writer, "LastOperationEndTime", solution.LastOperationEndTime.ToString());
                            XmlWriterHelper.WriteElement(_writer, "LastOperationResult", solution.LastOperationResult + "");
                            XmlWriterHelper.WriteElement(_writer, "Name", solution.Name);
                            // SolutionId, DeployedWebApplications and DeploymentState each have
                            // their own try. On an exception, the message is logged and an empty
                            // element with the same name is written, so the element is still
                            // present and the values after it are still collected.
                            try
                            {
                                XmlWriterHelper.WriteElement(_writer, "SolutionId", solution.SolutionId.ToString());
                            }
                            catch (System.Exception ex)
                            {
                                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", ex.Message);
                                XmlWriterHelper.WriteElement(_writer, "SolutionId", "");
                            }
                            XmlWriterHelper.WriteElement(_writer, "Status", solution.Status + "");
                            XmlWriterHelper.WriteElement(_writer, "TypeName", solution.TypeName);
                            XmlWriterHelper.WriteElement(_writer, "Version", solution.Version);
                            try
                            {
                                XmlWriterHelper.WriteElement(_writer, "DeployedWebApplicationsCount", solution.DeployedWebApplications.Count);
                            }
                            catch (System.Exception ex)
                            {
                                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", ex.Message);
                                XmlWriterHelper.WriteElement(_writer, "DeployedWebApplicationsCount", "");
                            }
                            try
                            {
                                XmlWriterHelper.WriteElement(_writer, "DeploymentState", solution.DeploymentState + "");
                            }
                            catch (System.Exception ex)
                            {
                                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", ex.Message);
                                XmlWriterHelper.WriteElement(_writer, "DeploymentState", "");
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // Catches failures from the values that have no try of their own; the
                            // values after the failing one in this solution are skipped.
                            ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", ex.Message);
                        }
                        finally
                        {

                            _writer.WriteEndElement(); //Solution
                        }
                    }
                    processed = true;
                }
                catch (System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Enumerating solutions", ex.Message);
                }
                finally
                {
                    // Closed in finally so the Solutions wrapper ends even if enumerating the
                    // collection throws.
                    _writer.WriteEndElement(); //Solutions
                }
            }

            return processed;
        }

        /// <summary>
        /// Writes each farm service with its timer job definitions nested inside. Errors are
        /// contained at three levels: one job definition, the job definition enumeration of a
        /// service, and one service. Each level logs and moves on, and the method returns true only
        /// when all services were enumerated.
        /// </summary>
        private bool GetServicesInformation(SPServiceCollection spservices)
        {
            bool processed = false;
            if (spservices != null)
            {
                try
                {
                    _writer.WriteStartElement("Services");
                    foreach (SPService service in spservices)
                    {
                        try
                        {
                            // Unlike in the server and solution loops, the start element is inside
                            // the try; the finally below closes it.
                            _writer.WriteStartElement("Service");
                            // Same null-to-empty rule as DeployedServersCount; InstanceCount below
                            // follows it too.
                            XmlWriterHelper.WriteElement(_writer, "ApplicationCount", (service.Applications != null) ? Convert.ToString(service.Applications.Count) : "");
                            XmlWriterHelper.WriteElement(_writer, "CanUpgrade", service.CanUpgrade.ToString());
                            XmlWriterHelper.WriteElement(_writer, "DisplayName", service.DisplayName);
                            XmlWriterHelper.WriteElement(_writer, "Id", service.Id.ToString());
                            XmlWriterHelper.WriteElement(_writer, "InstanceCount", (service.Instances != null) ? Convert.ToString(service.Instances.Count) : "");
                            XmlWriterHelper.WriteElement(_writer, "IsBackwardsCompatible", service.IsBackwardsCompatible + "");
                            XmlWriterHelper.WriteElement(_writer, "Name", service.Name);
                            XmlWriterHelper.WriteElement(_writer, "NeedsUpgrade", service.NeedsUpgrade.ToString());
                            XmlWriterHelper.WriteElement(_writer, "Required", service.Required.ToString());
                            XmlWriterHelper.WriteElement(_writer, "Status", service.Status + "");
                            XmlWriterHelper.WriteElement(_writer, "TypeName", service.TypeName);
                            XmlWriterHelper.WriteElement(_writer, "Version", service.Version);
                            try
                            {
                                // JobDefinitions is opened for every service that gets this far
                                // and closed in its own finally, so a failing enumeration leaves
                                // an empty or partial list that is still closed.
                                _writer.WriteStartElement("JobDefinitions");
                                foreach (SPJobDefinition jobdef in service.JobDefinitions)
                                {
                                    try
                                    {
                                        _writer.WriteStartElement("JobDefinition");
                                        XmlWriterHelper.WriteElement(_writer, "CanRenameOnRestore", jobdef.CanRenameOnRestore.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "CanSelectForBackup", jobdef.CanSelectForBackup.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "CanSelectForRestore", jobdef.CanSelectForRestore.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "DiskSizeRequired", jobdef.DiskSizeRequired.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "DisplayName", jobdef.DisplayName);
                                        XmlWriterHelper.WriteElement(_writer, "Id", jobdef.Id.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "IsDisabled", jobdef.IsDisabled.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "LastRunTime", jobdef.LastRunTime.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "LockType", jobdef.LockType + "");
                                        XmlWriterHelper.WriteElement(_writer, "Name", jobdef.Name);
                                        XmlWriterHelper.WriteElement(_writer, "Status", jobdef.Status + "");
                                        XmlWriterHelper.WriteElement(_writer, "Title", jobdef.Title);
                                        XmlWriterHelper.WriteElement(_writer, "TypeName", jobdef.TypeName);
                                        XmlWriterHelper.WriteElement(_writer, "VerboseTracingEnabled", jobdef.VerboseTracingEnabled.ToString());
                                        XmlWriterHelper.WriteElement(_writer, "Version", jobdef.Version.ToString());
                                    }
                                    catch (System.Exception ex)
                                    {
                                        ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect service data with jobDefinition", ex.Message);
                                    }
                                    finally
                                    {
                                        // Paired with the start element in this try, so it also
                                        // closes a partly written JobDefinition when a value
                                        // throws.
                                        _writer.WriteEndElement(); //JobDefinition
                                    }
                                }
                            }
                            catch (System.Exception ex)
                            {
                                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Enumerating jobDefinitions", ex.Message);
                            }
                            finally
                            {
                                _writer.WriteEndElement(); //JobDefinitions
                            }
                        }
                        catch (System.Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect service data", ex.Message);
                        }
                        finally
                        {
                            // Closes Service after its values and job definitions, or after a
                            // failure partway through them.
                            _writer.WriteEndElement(); //Service
                        }
                    }
                    processed = true;
                }
                catch (System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Enumerating services", ex.Message);
                }
                finally
                {
                    _writer.WriteEndElement(); //Services
                }
            }

            return processed;
        }

        /// <summary>
        /// Writes one Server element per farm server, setting _spserver on each pass so the
        /// throttling percentage property reads that server. Returns true after a full enumeration;
        /// null input returns false and writes nothing.
        /// </summary>
        private bool GetServerInformation(SPServerCollection spservers)
        {
            bool status = false;
            if (spservers != null)
            {
                try
                {
                    _writer.WriteStartElement("Servers");
                    foreach (SPServer spserver in spservers)
                    {
                        _writer.WriteStartElement("Server");
                        try
                        {
                            // Assigned before the property read below, so that value belongs to
                            // this server and not the previous one.
                            _spserver = spserver;
                            XmlWriterHelper.WriteElement(_writer, "Address", spserver.Address);
                            XmlWriterHelper.WriteElement(_writer, "CacheHostApproachingThrottlingThresholdPercentage", CacheHostApproachingThrottlingThresholdPercentage);
                            XmlWriterHelper.WriteElement(_writer, "CanUpgrade", spserver.CanUpgrade.ToString());
                            XmlWriterHelper.WriteElement(_writer, "DisplayName", spserver.DisplayName);
                            XmlWriterHelper.WriteElement(_writer, "Id", spserver.Id.ToString());
                            XmlWriterHelper.WriteElement(_writer, "Name", spserver.Name);
                            XmlWriterHelper.WriteElement(_writer, "IsBackwardsCompatible", spserver.IsBackwardsCompatible + "");
                            XmlWriterHelper.WriteElement(_writer, "NeedsUpgrade", spserver.NeedsUpgrade.ToString());
                            // Role is written as its integer value, unlike Status, whose
                            // concatenation with "" gives the enum name.
                            XmlWriterHelper.WriteElement(_writer, "Role", ((int)spserver.Role));
                            XmlWriterHelper.WriteElement(_writer, "Status", spserver.Status + "");
                            XmlWriterHelper.WriteElement(_writer, "TypeName", spserver.TypeName);
                            XmlWriterHelper.WriteElement(_writer, "Version", spserver.Version);
                        }
                        catch (System.Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect server data", ex.Message);
                        }
                        finally
                        {
                            // In finally so each Server element is closed even if one of its
                            // values throws.
                            _writer.WriteEndElement(); //Server
                        }
                    }
                    status = true;
                }
                catch (System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Enumerating servers", ex.Message);
                }
                finally
                {
                    _writer.WriteEndElement(); //Servers
                }
            }
            return status;
        }

        /// <summary>
        /// Writes farm values as direct children of the Farm element that OnCollect opened, with no
        /// wrapper of its own. Any exception skips the remaining values and returns false.
        /// </summary>
        private bool GetFarmInformation(SPFarm spfarm)
        {
            bool status = false;
            try
            {
                // The request's task id comes first, linking the output to the request that
                // produced it.
                XmlWriterHelper.WriteElement(_writer, "JobId", _task.TaskId);
                XmlWriterHelper.WriteElement(_writer, "Name", spfarm.Name);
                XmlWriterHelper.WriteElement(_writer, "CanRenameOnRestore", spfarm.CanRenameOnRestore);
                XmlWriterHelper.WriteElement(_writer, "CanUpgrade", spfarm.CanUpgrade.ToString());
                XmlWriterHelper.WriteElement(_writer, "DisplayName", spfarm.DisplayName);
                XmlWriterHelper.WriteElement(_writer, "DiskSizeRequired", spfarm.DiskSizeRequired.ToString());
                XmlWriterHelper.WriteElement(_writer, "DaysBeforePasswordExpirationToSendEmail", spfarm.DaysBeforePasswordExpirationToSendEmail);
                XmlWriterHelper.WriteElement(_writer, "Id", spfarm.Id.ToString());
                XmlWriterHelper.WriteElement(_writer, "IsBackwardsCompatible", spfarm.IsBackwardsCompatible + "");
                XmlWriterHelper.WriteElement(_writer, "PersistedFileChunkSize", spfarm.PersistedFileChunkSize);
                XmlWriterHelper.WriteElement(_writer, "Status", spfarm.Status + "");
                XmlWriterHelper.WriteElement(_writer, "TypeName", spfarm.TypeName);
                XmlWriterHelper.WriteElement(_writer, "Version", spfarm.Version);
                status = true;
            }
            catch (System.Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().Error("FarmDataCollector", "OnCollect", "Collect farm data", ex.Message);
            }
            return status;
        }
        #endregion

        /// <summary>
        /// Returns the LCID used to build the CultureInfo for feature titles and descriptions. It
        /// prefers SharePoint's global server language. If reading that throws, it falls back to
        /// the current thread's UI culture and logs the message, so the initial 0 is replaced on
        /// both paths.
        /// </summary>
        internal int GetLocaleId()
        {
            int spServerLCID = 0;
            try
            {
                spServerLCID = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (System.Exception exc)
            {
                spServerLCID = System.Threading.Thread.CurrentThread.CurrentUICulture.LCID;
                ErrorLogHost.ErrorLogger.GetInstance().Error("WebApplicationDataCollector", "GetSharePointLocaleID", new[] { exc.Message });
            }
            return spServerLCID;
        }
    }
}
