/*
 * Writes a snapshot of the local SharePoint farm into the collector's message writer as nested
 * XML, and reports progress as it goes. OnCollect opens the Data and Farm elements and writes the
 * farm's own settings through SetFarmData. It then runs the server, service, solution and
 * feature-definition sections, each only when the audit scope asks for it. Finally it flushes,
 * closes and rewinds the message stream for whoever reads it next. The four section methods share
 * one shape: open a list element, write one child per item inside a try/finally so a failing
 * property still closes its element, log errors and carry on, and return true only when the whole
 * enumeration finished.
 */
namespace DataCollection
{
    using System;
    using System.Globalization;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using AgentCore;


    internal partial class FarmDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Set to each feature definition in turn while SetFarmFeatureDefinitionsInfo walks the
        /// collection, so after a run it holds the last one enumerated.
        /// </summary>
        private SPFeatureDefinition _spFeatureDefinition;
        /// <summary>
        /// Set to each server in turn while SetFarmServersInfo walks the collection.
        /// </summary>
        private SPServer _spServer;
        /// <summary>
        /// The same request object handed to the base class; this class reads FarmCount, JobId and
        /// ScopeTypesToAudit from it.
        /// </summary>
        private ReportRequestManager reportingSetting;
        /// <summary>
        /// Returns an empty string, so every Server element gets this tag with no content.
        /// </summary>
        public string CacheHostApproachingThrottlingThresholdPercentage
        {
            get { return ""; }
        }

        /// <summary>
        /// Returns an empty string, so every FeatureDefinition element gets an empty
        /// CompatibilityLevel tag.
        /// </summary>
        public string CompatibilityLevel
        {
            get { return ""; }
        }

        /// <summary>
        /// Passes its own name and the request to the base, and keeps the request for the scope
        /// checks and progress figures used in OnCollect.
        /// </summary>
        internal FarmDataCollector(ReportRequestManager _ReportingSetting) : base("FarmDataCollector", _ReportingSetting)
        {
            reportingSetting = _ReportingSetting;
        }

        /// <summary>
        /// Returns the result of the last section that ran, not a combined result: with "Full" that
        /// is the feature-definition section. With no matching scope it returns false even though
        /// the farm settings were written. The result of SetFarmData is not used.
        /// </summary>
        protected override bool OnCollect()
        {
            bool success = false;
            SPFarm spFarm = SPFarm.Local;
            try
            {
                // For any nonzero FarmCount the count cancels out: FarmCount / 5 / FarmCount is
                // 0.2, times 100 gives 20. The five steps therefore reach 20, 40, 60, 80 and 100
                // percent.
                float increment = reportingSetting.FarmCount / 5f / reportingSetting.FarmCount * 100f;
                float progressCount = 0;

                MessageWriter.WriteStartElement("Data");
                   
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Farm");
                
                // Progress advances before each section whether or not that section runs, so a
                // skipped section still moves the bar by its fixed 20 percent.
                progressCount = progressCount +increment;
                MessageWriter.WriteStartElement("Farm");
                // Writes the farm's own fields straight into the Farm element opened above;
                // SetFarmData opens no element of its own.
                SetFarmData(spFarm);
                SendProcessStatus("Collecting Farm configuration settings...", progressCount.ToString(), reportingSetting.FarmCount.ToString(), reportingSetting.JobId);
                progressCount = progressCount + increment;
                // "Full" turns on every section; otherwise a section runs only when its own name
                // (Servers, Services, FarmSolutions, FeatureDefinitions) is in the scope list.
                if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("Servers"))
                {
                    SPServerCollection spServers = spFarm.Servers;
                    // Each section overwrites success, so an earlier failure is hidden when a
                    // later section succeeds.
                    success = SetFarmServersInfo(spServers);
                    SendProcessStatus("Collecting server's in farm...", progressCount.ToString(), reportingSetting.FarmCount.ToString(), reportingSetting.JobId);
                }

                progressCount = progressCount + increment;
                if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("Services"))
                {
                    SPServiceCollection spServices = spFarm.Services;
                    success = SetFarmServicesInfo(spServices);
                    SendProcessStatus("Collecting service's in farm...", progressCount.ToString(), reportingSetting.FarmCount.ToString(), reportingSetting.JobId);
                }

                progressCount = progressCount + increment;
                if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("FarmSolutions"))
                {
                    SPSolutionCollection spSolutions = spFarm.Solutions;
                    success = SetFarmSolutionsInfo(spSolutions);
                    SendProcessStatus("Collecting solution's in farm...", progressCount.ToString(), reportingSetting.FarmCount.ToString(), reportingSetting.JobId);
                }

                progressCount = progressCount + increment;
                if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("FeatureDefinitions"))
                {
                    SPFeatureDefinitionCollection spFeatureDefinitions = spFarm.FeatureDefinitions;
                    success = SetFarmFeatureDefinitionsInfo(spFeatureDefinitions);
                    SendProcessStatus("Collecting feature's in farm...", progressCount.ToString(), reportingSetting.FarmCount.ToString(), reportingSetting.JobId);
                }


                // Closes the Farm element; Data is still open when the finally block flushes and
                // closes the writer.
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                // Any exception escaping a section ends the remaining sections. Only the message
                // is logged, and the method returns whatever success held at that point.
                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                // Runs on success and failure alike. After Close the writer cannot be used again,
                // and resetting Position to 0 lets the next reader consume the message stream from
                // its start.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
            }
            return success;
        }

        /// <summary>
        /// Writes a FeatureDefinitions element with one FeatureDefinition child per definition. A
        /// null collection writes nothing and returns false. The method returns true only when the
        /// loop completes; errors inside one definition are logged and do not change the result.
        /// </summary>
        private bool SetFarmFeatureDefinitionsInfo(SPFeatureDefinitionCollection spFeatureDefinitions)
        {
            bool success = false;
            if (spFeatureDefinitions != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("FeatureDefinitions");
                    // The culture is built once from the farm's language, so Description and Name
                    // come out localized to it. If the LCID is not a valid culture, the
                    // constructor throws inside the try, the outer catch logs it, no definitions
                    // are written, and the finally still closes FeatureDefinitions.
                    CultureInfo culter = new CultureInfo(GetLocaleId());
                    foreach (SPFeatureDefinition spFD in spFeatureDefinitions)
                    {
                        _spFeatureDefinition = spFD;
                        MessageWriter.WriteStartElement("FeatureDefinition");
                        // A property that throws stops the remaining fields of this one definition
                        // only. The fields already written stay, and the finally closes the
                        // element so later siblings nest correctly.
                        try
                        {
                            XmlWriterExtensions.WriteElement(MessageWriter, "ActivateOnDefault", spFD.ActivateOnDefault.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "AlwaysForceInstall", spFD.AlwaysForceInstall.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "AutoActivateInCentralAdmin", spFD.AutoActivateInCentralAdmin.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "CompatibilityLevel", CompatibilityLevel.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "DefaultResourceFile", spFD.DefaultResourceFile);
                            XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", spFD.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Description", spFD.GetDescription(culter));
                            XmlWriterExtensions.WriteElement(MessageWriter, "Hidden", spFD.Hidden.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", spFD.Id.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Name", spFD.GetTitle(culter));
                            XmlWriterExtensions.WriteElement(MessageWriter, "ReceiverAssembly", spFD.ReceiverAssembly);
                            XmlWriterExtensions.WriteElement(MessageWriter, "ReceiverClass", spFD.ReceiverClass);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Scope", spFD.Scope.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Status", spFD.Status.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", spFD.TypeName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Version", spFD.Version.ToString());
                        }
                        catch (Exception fex)
                        {
                            // The third argument names the step that failed, since all log calls
                            // in this class pass "OnCollect" as the method.
                            ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect FeatureDefinition data", fex.Message);
                        }
                        finally
                        {
                            MessageWriter.WriteEndElement();
                        }
                    }
                    success = true;
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Enumerating FeatureDefinitions", ex.Message);
                }
                finally
                {
                    // Closes FeatureDefinitions even after an enumeration failure, keeping the
                    // element balanced for the caller's Farm end tag.
                    MessageWriter.WriteEndElement();
                }
            }
            return success;
        }

        /// <summary>
        /// Writes a Solutions element with one Solution child per farm solution. The null, error
        /// and return rules match SetFarmFeatureDefinitionsInfo.
        /// </summary>
        private bool SetFarmSolutionsInfo(SPSolutionCollection spSolutionCollection)
        {
            bool success = false;
            if (spSolutionCollection != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("Solutions");
                    foreach (SPSolution spSolution in spSolutionCollection)
                    {
                        MessageWriter.WriteStartElement("Solution");
                        try
                        {
                            XmlWriterExtensions.WriteElement(MessageWriter, "Deployed", spSolution.Deployed);
                            // A null DeployedServers collection gives an empty count rather than
                            // 0.
                            XmlWriterExtensions.WriteElement(MessageWriter, "DeployedServersCount", spSolution.DeployedServers != null ? Convert.ToString(spSolution.DeployedServers.Count) : "");//int
                            System.Collections.Generic.List<string> lstServers = new System.Collections.Generic.List<string>();
                            if (spSolution.DeployedServers != null)
                            {
                                foreach (SPServer server in spSolution.DeployedServers)
                                {
                                    lstServers.Add(server.DisplayName);
                                }
                                // Server display names joined by commas: two servers named A and B
                                // give "A,B", and an empty collection gives an empty string.
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeployedServers", String.Join(",", lstServers.ToArray()));//name						
                            }
                            else
                            {
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeployedServers", "");
                            }

                            XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", spSolution.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", spSolution.Id.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "IsWebPartPackage", spSolution.IsWebPartPackage.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "JobExists", spSolution.JobExists.ToString());//true / false
                            XmlWriterExtensions.WriteElement(MessageWriter, "LanguagePacksCount", spSolution.LanguagePacks != null ? Convert.ToString(spSolution.LanguagePacks.Count) : "");//int
                            XmlWriterExtensions.WriteElement(MessageWriter, "LastOperationDetails", spSolution.LastOperationDetails);
                            XmlWriterExtensions.WriteElement(MessageWriter, "LastOperationEndTime", spSolution.LastOperationEndTime.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "LastOperationResult", spSolution.LastOperationResult.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Name", spSolution.Name);
                            // SolutionId, DeployedWebApplicationsCount and DeploymentState each
                            // have their own try. When one of them throws, an empty element with
                            // the same name is written and the remaining fields still follow, so
                            // the child list keeps the same order.
                            try
                            {
                                XmlWriterExtensions.WriteElement(MessageWriter, "SolutionId", spSolution.SolutionId.ToString());//GUID
                            }
                            catch (Exception fex)
                            {
                                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", fex.Message);
                                XmlWriterExtensions.WriteElement(MessageWriter, "SolutionId", "");
                            }
                            XmlWriterExtensions.WriteElement(MessageWriter, "Status", spSolution.Status.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", spSolution.TypeName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Version", spSolution.Version);//long
                            try
                            {
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeployedWebApplicationsCount", spSolution.DeployedWebApplications.Count);//int
                            }
                            catch (Exception fex)
                            {
                                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", fex.Message);
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeployedWebApplicationsCount", "");
                            }
                            try
                            {
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeploymentState", spSolution.DeploymentState.ToString());
                            }
                            catch (Exception fex)
                            {
                                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", fex.Message);
                                XmlWriterExtensions.WriteElement(MessageWriter, "DeploymentState", "");
                            }
                        }
                        catch (Exception fex)
                        {
                            // Catches failures from the unguarded properties; those end this
                            // solution's fields early, and the finally still closes the Solution
                            // element.
                            ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect solution data", fex.Message);
                        }
                        finally
                        {
                            MessageWriter.WriteEndElement();
                        }
                    }
                    success = true;
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Enumerating solutions", ex.Message);
                }
                finally
                {
                    MessageWriter.WriteEndElement();
                }
            }
            return success;
        }

        /// <summary>
        /// Writes a Services element with one Service per farm service, and inside each a
        /// JobDefinitions list of that service's timer job definitions. The nesting is Services
        /// &gt; Service &gt; fields and JobDefinitions &gt; JobDefinition. Only the outer
        /// enumeration decides the return value.
        /// </summary>
        private bool SetFarmServicesInfo(SPServiceCollection spServices)
        {
            bool success = false;
            if (spServices != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("Services");
                    foreach (SPService spService in spServices)
                    {                        
                        try
                        {
                            MessageWriter.WriteStartElement("Service");
                            // ApplicationCount and InstanceCount become empty strings when the
                            // collection is null, instead of failing the whole service.
                            XmlWriterExtensions.WriteElement(MessageWriter, "ApplicationCount", spService.Applications != null ? Convert.ToString(spService.Applications.Count) : "");//int
                            XmlWriterExtensions.WriteElement(MessageWriter, "CanUpgrade", spService.CanUpgrade.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", spService.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", spService.Id.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "InstanceCount", spService.Instances != null ? Convert.ToString(spService.Instances.Count) : "");//int
                            XmlWriterExtensions.WriteElement(MessageWriter, "IsBackwardsCompatible", spService.IsBackwardsCompatible.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Name", spService.Name); /**Service name**/
                            XmlWriterExtensions.WriteElement(MessageWriter, "NeedsUpgrade", spService.NeedsUpgrade.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Required", spService.Required.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Status", spService.Status.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", spService.TypeName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Version", spService.Version);
                            #region JobDefinitions
                            // The job definition list has its own try/finally. A failure while
                            // enumerating jobs closes JobDefinitions and leaves the Service
                            // element intact.
                            try
                            {
                                MessageWriter.WriteStartElement("JobDefinitions");
                                foreach (SPJobDefinition jobDefinition in spService.JobDefinitions)
                                {
                                    // Each job is guarded separately, so one job whose properties
                                    // throw leaves a partial JobDefinition and the loop moves on
                                    // to the next job.
                                    try
                                    {
                                        MessageWriter.WriteStartElement("JobDefinition");

                                        XmlWriterExtensions.WriteElement(MessageWriter, "CanRenameOnRestore", jobDefinition.CanRenameOnRestore.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "CanSelectForBackup", jobDefinition.CanSelectForBackup.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "CanSelectForRestore", jobDefinition.CanSelectForRestore.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "DiskSizeRequired", jobDefinition.DiskSizeRequired.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", jobDefinition.DisplayName);
                                        XmlWriterExtensions.WriteElement(MessageWriter, "Id", jobDefinition.Id.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "IsDisabled", jobDefinition.IsDisabled.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "LastRunTime", jobDefinition.LastRunTime.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "LockType", jobDefinition.LockType.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "Name", jobDefinition.Name);
                                        XmlWriterExtensions.WriteElement(MessageWriter, "Status", jobDefinition.Status.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "Title", jobDefinition.Title);
                                        XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", jobDefinition.TypeName);
                                        XmlWriterExtensions.WriteElement(MessageWriter, "VerboseTracingEnabled", jobDefinition.VerboseTracingEnabled.ToString());
                                        XmlWriterExtensions.WriteElement(MessageWriter, "Version", jobDefinition.Version.ToString());
                                    }
                                    catch (Exception fex)
                                    {
                                        ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect service data with jobDefinition", fex.Message);
                                    }
                                    finally
                                    {
                                        MessageWriter.WriteEndElement();
                                    }
                                }
                            }
                            catch(Exception ex)
                            {
                                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Enumerating jobDefinitions", ex.Message);
                            }
                            finally
                            {
                                // Closes JobDefinitions; the Service element is closed by the
                                // finally of the surrounding try.
                                MessageWriter.WriteEndElement();
                            }
                            #endregion
                        }
                        catch (Exception fex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect service data", fex.Message);
                        }
                        finally
                        {
                                MessageWriter.WriteEndElement();
                        }
                    }
                    success = true;
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Enumerating services", ex.Message);
                }
                finally
                {
                    MessageWriter.WriteEndElement();
                }
            }
            return success;
        }

        /// <summary>
        /// Writes a Servers element with one Server per farm server. The null, error and return
        /// rules match the other section methods.
        /// </summary>
        private bool SetFarmServersInfo(SPServerCollection spServers)
        {
            bool success = false;
            if (spServers != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("Servers");
                    foreach (SPServer spServer in spServers)
                    {
                        MessageWriter.WriteStartElement("Server");
                        try
                        {
                            _spServer = spServer;
                            XmlWriterExtensions.WriteElement(MessageWriter, "Address", spServer.Address);
                            XmlWriterExtensions.WriteElement(MessageWriter, "CacheHostApproachingThrottlingThresholdPercentage", CacheHostApproachingThrottlingThresholdPercentage);
                            XmlWriterExtensions.WriteElement(MessageWriter, "CanUpgrade", spServer.CanUpgrade.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", spServer.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", spServer.Id.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Name", spServer.Name);
                            XmlWriterExtensions.WriteElement(MessageWriter, "IsBackwardsCompatible", spServer.IsBackwardsCompatible.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "NeedsUpgrade", spServer.NeedsUpgrade.ToString());
                            // Role is written as the enum's numeric value, while Status below is
                            // written as its name.
                            XmlWriterExtensions.WriteElement(MessageWriter, "Role", (int)spServer.Role);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Status", spServer.Status.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", spServer.TypeName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Version", spServer.Version);

                        }
                        catch (Exception fex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect server data", fex.Message);
                        }
                        finally
                        {
                            MessageWriter.WriteEndElement();
                        }
                    }
                    success = true;
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Enumerating servers", ex.Message);
                }
                finally
                {
                    MessageWriter.WriteEndElement();
                }
            }
            return success;
        }

        /// <summary>
        /// Writes the farm's top-level fields into the element already opened by the caller. JobId
        /// comes first so the farm record can be matched to its job. It returns false if any
        /// property throws, and the fields written before the failure stay in the output.
        /// </summary>
        private bool SetFarmData(SPFarm spFarm)
        {
            bool success = false;
            try
            {
                XmlWriterExtensions.WriteElement(MessageWriter, "JobId", reportingSetting.JobId);
                XmlWriterExtensions.WriteElement(MessageWriter, "Name", spFarm.Name);
                XmlWriterExtensions.WriteElement(MessageWriter, "CanRenameOnRestore", spFarm.CanRenameOnRestore);
                XmlWriterExtensions.WriteElement(MessageWriter, "CanUpgrade", spFarm.CanUpgrade.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", spFarm.DisplayName);
                XmlWriterExtensions.WriteElement(MessageWriter, "DiskSizeRequired", spFarm.DiskSizeRequired.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "DaysBeforePasswordExpirationToSendEmail", spFarm.DaysBeforePasswordExpirationToSendEmail);
                XmlWriterExtensions.WriteElement(MessageWriter, "Id", spFarm.Id.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "IsBackwardsCompatible", spFarm.IsBackwardsCompatible.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "PersistedFileChunkSize", spFarm.PersistedFileChunkSize);
                XmlWriterExtensions.WriteElement(MessageWriter, "Status", spFarm.Status.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", spFarm.TypeName);
                XmlWriterExtensions.WriteElement(MessageWriter, "Version", spFarm.Version);
                success = true;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogInstance().Error("FarmDataCollector", "OnCollect", "Collect farm data", ex.Message);
            }
            return success;
        }

        /// <summary>
        /// Returns the LCID of the farm's global server language, or the current UI culture's LCID
        /// when that lookup throws. It is called once per feature-definition pass to build the
        /// culture for titles and descriptions.
        /// </summary>
        internal Int32 GetLocaleId()
        {
            Int32 localeId = 0;
            try
            {
                localeId = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                // The fallback is the calling thread's UI culture, so the language of the output
                // then depends on the account and thread that run the collector.
                localeId = System.Globalization.CultureInfo.CurrentUICulture.LCID;
                ErrorLogHost.ErrorLogger.GetLogInstance().Error("WebApplicationDataCollector", "GetSharePointLocaleID", ex.Message);
            }
            return localeId;
        }

    }
}
