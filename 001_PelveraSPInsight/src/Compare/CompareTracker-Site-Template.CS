using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class CompareTrackerInner
        {
            //Load SiteTemplates
           public async Task LoadSitetemplates(Web web)
        {
            using (SharePointContext context = new SharePointContext(oTaskParameter.ServerDetails.GetConnectionString()))
            {
                try
                {
                    try
                    {
                        context.SourceSiteTemplates.RemoveRange(context.SourceSiteTemplates);
                        context.TargetSiteTemplates.RemoveRange(context.TargetSiteTemplates);
                        int primaryJobID = oTaskParameter.ServerData.Where(m=>m.IsPrimary==true).Select(m => m.JobId).FirstOrDefault();

                        List<Web> mWebs = new List<Web>();
                        List<string> sites = new List<string>();
                        if (oTaskParameter.Webs != null)
                        {
                            if (oTaskParameter.CompareAgentType == AgentType.DifferentAgent)
                                sites.AddRange(oTaskParameter.Webs.Select(item => item.ServerRelativeUrl).ToList());
                            else
                                sites.AddRange(oTaskParameter.Webs.Select(item => item.ID).ToList());

                            mWebs.AddRange(oTaskParameter.Webs.Where(m => m.JobId == primaryJobID));
                        }

                        HashSet<string> siteIds = new HashSet<string>(sites);

                        foreach (var id in siteIds)
                        {
                            List<Web> siteWebs = new List<Web>();
                            int primaryIndex = 0;

                            switch (oTaskParameter.CompareAgentType)
                            {
                                case AgentType.DifferentAgent:
                                    primaryIndex = mWebs.FindIndex(m => m.ServerRelativeUrl == id);
                                    break;
                                default:
                                    primaryIndex = mWebs.FindIndex(m => m.ID == id);
                                    break;
                            }

                            switch (oTaskParameter.CompareAgentType)
                            {
                                case AgentType.DifferentAgent:
                                    siteWebs.AddRange(oTaskParameter.Webs.Where(m => m.ServerRelativeUrl == id).ToList());
                                    break;
                                default:
                                    siteWebs.AddRange(oTaskParameter.Webs.Where(m => m.ID == id).ToList());
                                    break;
                            }

                            foreach (var siteWeb in siteWebs)
                            {
                                foreach (var job in oTaskParameter.ServerData)
                                {
                                    if (siteWeb.JobId != job.JobId)
                                        continue;

                                    List<string> templateNames = new List<string>();
                                    if (siteWeb.SiteTemplates != null)
                                    {
                                        foreach (var item in siteWebs.Where(w => w.SiteTemplates != null))
                                        {
                                            if (oTaskParameter.CompareAgentType == AgentType.DifferentAgent)
                                                templateNames.AddRange(item.SiteTemplates.Select(m => m.Name).ToList());
                                            else
                                                templateNames.AddRange(item.SiteTemplates.Select(m => m.ID.ToString()).ToList());
                                        }
                                    }

                                    HashSet<string> sitetemplates = new HashSet<string>(templateNames);

                                    foreach (var name in sitetemplates)
                                    {
                                        if (!object.ReferenceEquals(siteWeb, siteWebs[0]))
                                            continue;

                                        CompareSourceSiteTemplate oCompareSourceSitetemplate = new CompareSourceSiteTemplate();
                                        AllSiteTemplate sourceTemplate = new AllSiteTemplate();

                                        foreach (var site in siteWebs.OrderBy(w => w.JobId != primaryJobID))
                                        {
                                            foreach (var domain in oTaskParameter.ServerData)
                                            {
                                                if (domain.JobId == site.JobId)
                                                {
                                                    if (domain.IsPrimary && !primaryIndex.Equals(-1))
                                                    {
                                                        int foundIndex = 0;

                                                        switch (oTaskParameter.CompareAgentType)
                                                        {
                                                            case AgentType.DifferentAgent:
                                                                sourceTemplate = mWebs[primaryIndex].SiteTemplates?.Where(m => m.Name == name).FirstOrDefault();
                                                                break;
                                                            default:
                                                                sourceTemplate = mWebs[primaryIndex].SiteTemplates?.Where(m => m.ID.ToString() == name).FirstOrDefault();
                                                                break;
                                                        }

                                                        switch (oTaskParameter.CompareAgentType)
                                                        {
                                                            case AgentType.DifferentAgent:
                                                                foundIndex = mWebs[primaryIndex].SiteTemplates?.FindIndex(m => m.Name == name) ?? -1;
                                                                break;
                                                            default:
                                                                foundIndex = mWebs[primaryIndex].SiteTemplates?.FindIndex(m => m.ID.ToString() == name) ?? -1;
                                                                break;
                                                        }


                                                        if (!foundIndex.Equals(-1))
                                                        {
                                                            oCompareSourceSitetemplate.Url = sourceTemplate.Web.Url;
                                                            oCompareSourceSitetemplate.SiteId = sourceTemplate.Web.ID;
                                                            oCompareSourceSitetemplate.ServerRelativeUrl = sourceTemplate.Web.ServerRelativeUrl;
                                                            oCompareSourceSitetemplate.SiteUniqueId = sourceTemplate.Web.uniqueId;
                                                            oCompareSourceSitetemplate.jobId = sourceTemplate.Web.JobId;
                                                            oCompareSourceSitetemplate.SiteTemplateId = sourceTemplate.ID.ToString();
                                                            oCompareSourceSitetemplate.SiteTemplateUniqueId = sourceTemplate.uniqueId;
                                                            oCompareSourceSitetemplate.SiteTemplateName = sourceTemplate.Name;


                                                            context.SourceSiteTemplates.Add(oCompareSourceSitetemplate);
                                                            await context.SaveChangesAsync();
                                                        }

                                                    }

                                                    ComparisonDetails mComparisonDetails = new ComparisonDetails();

                                                    mComparisonDetails.Type = SPTreeNodeType.Sitetemplate;

                                                    CompareTargetSiteTemplate oCompareTargetSitetemplate = new CompareTargetSiteTemplate();
                                                    AllSiteTemplate targetTemplate = new AllSiteTemplate();

                                                    if (!domain.IsPrimary)
                                                    {
                                                        switch (oTaskParameter.CompareAgentType)
                                                        {
                                                            case AgentType.DifferentAgent:
                                                                targetTemplate = site.SiteTemplates?.Where(m => m.Name == name).FirstOrDefault();
                                                                break;
                                                            default:
                                                                targetTemplate = site.SiteTemplates?.Where(m => m.ID.ToString() == name).FirstOrDefault();
                                                                break;
                                                        }

                                                        if (!primaryIndex.Equals(-1) && sourceTemplate != null)
                                                        {
                                                            AllSiteTemplateViewModel sourceViewModel = new AllSiteTemplateViewModel(sourceTemplate);
                                                            AllSiteTemplateViewModel targetViewModel = new AllSiteTemplateViewModel(targetTemplate);


                                                            mComparisonDetails.differences = sourceViewModel.GetDifference(targetViewModel);

                                                        }
                                                        if (targetTemplate != null)
                                                        {
                                                            oCompareTargetSitetemplate.Url = targetTemplate.Web.Url;
                                                            oCompareTargetSitetemplate.SiteId = targetTemplate.Web.ID;
                                                            oCompareTargetSitetemplate.ServerRelativeUrl = targetTemplate.Web.ServerRelativeUrl;
                                                            oCompareTargetSitetemplate.SiteUniqueId = targetTemplate.Web.uniqueId;
                                                            oCompareTargetSitetemplate.jobId = targetTemplate.Web.JobId;
                                                            oCompareTargetSitetemplate.SiteTemplateId = targetTemplate.ID.ToString();
                                                            oCompareTargetSitetemplate.SiteTemplateUniqueId = targetTemplate.uniqueId;
                                                            oCompareTargetSitetemplate.SiteTemplateName = targetTemplate.Name;

                                                            mComparisonDetails.UniqueId = targetTemplate.Web.uniqueId;
                                                            mComparisonDetails.JobId = targetTemplate.Web.JobId;
                                                            if (oCompareSourceSitetemplate.uniqueId != 0)
                                                                oCompareTargetSitetemplate.SourceSiteTemplate = oCompareSourceSitetemplate;

                                                            string differences = "";
                                                            if (mComparisonDetails.differences != null)
                                                            {
                                                                foreach (string difference in mComparisonDetails.differences)
                                                                    differences += difference + ",";
                                                            }
                                                            if (differences != "")
                                                            {
                                                                string result = differences.Substring(0, differences.Length - 1);
                                                                oCompareTargetSitetemplate.Difference = result;
                                                            }
                                                            if (mComparisonDetails.differences != null)
                                                            {
                                                                if (mComparisonDetails.differences.Count > 0)
                                                                    oCompareTargetSitetemplate.Flag = "Different";
                                                                else
                                                                    oCompareTargetSitetemplate.Flag = "Same";
                                                            }
                                                            context.TargetSiteTemplates.Add(oCompareTargetSitetemplate);
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }

                                                }

                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                }
                finally
                {
                    context.SaveChanges();
                    oTaskParameter.NodeTypes.Add(SPTreeNodeType.Sitetemplate, "Site Templates");
                }
            }
        }

    }
}
}
