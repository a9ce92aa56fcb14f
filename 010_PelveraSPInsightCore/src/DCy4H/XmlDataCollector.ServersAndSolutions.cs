/*
 * Turns a loaded XML document into lists of farm model objects: servers, services, feature
 * definitions, farm and site-collection solutions, site pages, content databases and site
 * templates. Each parser uses the same two-stage scheme. First it selects every key element, such
 * as an Id, SolutionId, SitePageUrl or Title. Then, for each key, it builds absolute XPath
 * expressions of the form //Element[Key='value']/Field to fetch that record's fields from the
 * document root. The parsers share no state and can be called in any order; each one writes errors
 * to the active error log instead of throwing.
 */
namespace DCy4H
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Linq;
    using System.Xml.XPath;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.Windows.Application.Logging;
    
    internal partial class XmlDataCollector : IDataCollector
    {
        /// <summary>
        /// Builds one Server per Server/Id element anywhere in the document, reading the other
        /// fields by matching on that Id text.
        /// </summary>
        private List<Server> ParseServers(XPathNavigator XPathNavigator)
		{
			List<Server> servers = new List<Server>();
			try
			{
				// Document-wide descendant search, so Server elements are found at any depth; an
				// empty result gives an empty list and no log entry.
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//Server/Id");
				Server server;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					server = new Server();
					// Concatenating the navigator inserts its text value, so an Id of 7 becomes
					// //Server[Id='7']/Address. Each field repeats a full-document search, so the
					// cost grows with records × fields × document size. Two Server elements with
					// the same Id produce identical query strings and so the same field values,
					// added twice. An Id containing a single quote ends the literal early and
					// makes the expression invalid; the exception lands in the catch and stops the
					// loop.
					server.Address=XPathNavigator.GetValue("//Server[Id='" + node + "']/Address");
					// Boolean.Parse accepts only "True" or "False" (any case, surrounding
					// whitespace allowed). Any other text throws FormatException and a null throws
					// ArgumentNullException, and either one ends parsing at this record.
					server.CanUpgrade=Boolean.Parse(XPathNavigator.GetValue("//Server[Id='" + node + "']/CanUpgrade"));
					server.DisplayName=XPathNavigator.GetValue("//Server[Id='" + node + "']/DisplayName");
					// The key text must be a well-formed GUID, or the constructor throws and the
					// remaining servers are skipped.
					server.Id=new Guid(node.Value);
					server.IsBackwardsCompatible=Boolean.Parse(XPathNavigator.GetValue("//Server[Id='" + node + "']/IsBackwardsCompatible"));
					server.Name=XPathNavigator.GetValue("//Server[Id='" + node + "']/Name");
					server.NeedsUpgrade=Boolean.Parse(XPathNavigator.GetValue("//Server[Id='" + node + "']/NeedsUpgrade"));
					server.Role=XPathNavigator.GetValue("//Server[Id='" + node + "']/Role");
					server.Status=XPathNavigator.GetValue("//Server[Id='" + node + "']/Status");
					server.TypeName=XPathNavigator.GetValue("//Server[Id='" + node + "']/TypeName");
					server.Version=XPathNavigator.GetValue("//Server[Id='" + node + "']/Version");
					servers.Add(server);
				}
			}
			catch (Exception ex)
			{
				// The inner exception's message is logged when there is one, otherwise the
				// exception's own message, under the "StorageManager" source with an operation
				// label.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetServers", (ex.InnerException ?? ex).Message);
			}
			// After a failure the list still holds every server completed before it. The record
			// being built and all later ones are lost, and the caller is not told.
			return servers;
		}
		
		/// <summary>
		/// Same keyed lookup as for servers, but every field except Id is stored as raw text, so
		/// malformed counts or flags cannot fail here; only a non-GUID Id does.
		/// </summary>
		private List<Service> ParseServices(XPathNavigator XPathNavigator)
		{
			List<Service> services = new List<Service>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//Service/Id");
				Service service;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					service = new Service();
					service.ApplicationCount=XPathNavigator.GetValue("//Service[Id='" + node + "']/ApplicationCount");
					service.CanUpgrade=XPathNavigator.GetValue("//Service[Id='" + node + "']/CanUpgrade");
					service.DisplayName=XPathNavigator.GetValue("//Service[Id='" + node + "']/DisplayName");
					service.Id=new Guid(node.Value);
					service.IsBackwardsCompatible=XPathNavigator.GetValue("//Service[Id='" + node + "']/IsBackwardsCompatible");
					// The element read is InstanceCount, while the property it fills is
					// InstancesCount.
					service.InstancesCount=XPathNavigator.GetValue("//Service[Id='" + node + "']/InstanceCount");
					service.Name=XPathNavigator.GetValue("//Service[Id='" + node + "']/Name");
					service.NeedsUpgrade=XPathNavigator.GetValue("//Service[Id='" + node + "']/NeedsUpgrade");
					service.Required=XPathNavigator.GetValue("//Service[Id='" + node + "']/Required");
					service.Status=XPathNavigator.GetValue("//Service[Id='" + node + "']/Status");
					service.TypeName=XPathNavigator.GetValue("//Service[Id='" + node + "']/TypeName");
					service.Version=XPathNavigator.GetValue("//Service[Id='" + node + "']/Version");
					services.Add(service);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetServices", (ex.InnerException ?? ex).Message);
			}
			return services;
		}
		
		/// <summary>
		/// Feature definitions are keyed by their Id element; apart from Id, all fields are copied
		/// as unconverted strings.
		/// </summary>
		private List<FeatureDefinition> ParseFeatureDefinitions(XPathNavigator XPathNavigator)
		{
			List<FeatureDefinition> featureDefinitions = new List<FeatureDefinition>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//FeatureDefinition/Id");
				FeatureDefinition featureDefinition;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					featureDefinition = new FeatureDefinition();
					// Id is parsed first, so a malformed GUID fails before any field lookup runs
					// for that record.
					featureDefinition.Id=new Guid(node.Value);
					featureDefinition.ActivateOnDefault=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/ActivateOnDefault");
					featureDefinition.Name=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Name");
					featureDefinition.AlwaysForceInstall=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/AlwaysForceInstall");
					featureDefinition.AutoActivateInCentralAdmin=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/AutoActivateInCentralAdmin");
					featureDefinition.CompatibilityLevel=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/CompatibilityLevel");
					featureDefinition.Description=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Description");
					featureDefinition.DefaultResourceFile=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/DefaultResourceFile");
					featureDefinition.DisplayName=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/DisplayName");
					featureDefinition.Hidden=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Hidden");
					featureDefinition.ReceiverAssembly=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/ReceiverAssembly");
					featureDefinition.ReceiverClass=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/ReceiverClass");
					featureDefinition.Scope=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Scope");
					featureDefinition.Status=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Status");
					featureDefinition.TypeName=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/TypeName");
					featureDefinition.Version=XPathNavigator.GetValue("//FeatureDefinition[Id='" + node + "']/Version");
					featureDefinitions.Add(featureDefinition);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetFeatureDefinitions", (ex.InnerException ?? ex).Message);
			}
			return featureDefinitions;
		}
		
		/// <summary>
		/// Solutions are matched on SolutionId, not Id, and each is read from Solution elements
		/// anywhere in the document.
		/// </summary>
		private List<FarmSolution> ParseFarmSolutions(XPathNavigator XPathNavigator)
		{
			List<FarmSolution> solutions = new List<FarmSolution>();
			try
			{
				// This path is identical to the one in ParseSiteCollectionSolutions. Which model
				// is produced depends only on which method the caller picks for a given document.
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//Solution/SolutionId");
				FarmSolution solution;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					solution = new FarmSolution();
					solution.SolutionId=new Guid(node.Value);
					solution.Deployed=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Deployed");
					solution.Name=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Name");
					solution.DeployedServersCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedServersCount");
					solution.DeployedServers=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedServers");
					solution.DeployedWebApplicationsCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedWebApplicationsCount");
					solution.DeploymentState=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeploymentState");
					solution.IsWebPartPackage=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/IsWebPartPackage");
					solution.DisplayName=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DisplayName");
					// The farm variant reads an element named JobExists into JobExist.
					solution.JobExist=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/JobExists");
					solution.LanguagePacksCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LanguagePacksCount");
					// The separate Id child is parsed as a GUID as well. If it is missing or
					// malformed, the constructor throws and the loop stops, even when SolutionId
					// was valid.
					solution.Id=new Guid(XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Id"));
					solution.Version=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Version");
					solution.LastOperationDetails=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationDetails");
					solution.LastOperationEndTime=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationEndTime");
					solution.LastOperationResult = XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationResult");
					solution.Name=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Name");
					solution.Status=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Status");
					solution.TypeName=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/TypeName");
					solution.Version=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Version");
					solutions.Add(solution);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSolutions", (ex.InnerException ?? ex).Message);
			}
			return solutions;
		}
		
		/// <summary>
		/// Reads the same Solution element shape as the farm parser into SiteCollectionSolution,
		/// with two differences: job existence comes from a JobExist element, and JobStatus is also
		/// read.
		/// </summary>
		private List<SiteCollectionSolution> ParseSiteCollectionSolutions(XPathNavigator XPathNavigator)
		{
			List<SiteCollectionSolution> siteSolutions = new List<SiteCollectionSolution>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//Solution/SolutionId");
				SiteCollectionSolution siteSolution;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					siteSolution = new SiteCollectionSolution();
					siteSolution.SolutionId=new Guid(node.Value);
					siteSolution.Deployed=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Deployed");
					siteSolution.Name=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Name");
					siteSolution.DeployedServers=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedServers");
					siteSolution.DeployedServersCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedServersCount");
					siteSolution.DeployedWebApplicationsCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeployedWebApplicationsCount");
					siteSolution.DeploymentState=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DeploymentState");
					siteSolution.IsWebPartPackage=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/IsWebPartPackage");
					siteSolution.DisplayName=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/DisplayName");
					// Unlike the farm parser, this one reads an element named JobExist, so the
					// same XML yields different values in the two parsers.
					siteSolution.JobExist=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/JobExist");
					siteSolution.JobStatus=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/JobStatus");
					siteSolution.LanguagePacksCount=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LanguagePacksCount");
					siteSolution.Id=new Guid(XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Id"));
					siteSolution.Version=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Version");
					siteSolution.LastOperationDetails=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationDetails");
					siteSolution.LastOperationEndTime=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationEndTime");
					siteSolution.LastOperationResult = XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/LastOperationResult");
					siteSolution.Name=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Name");
					siteSolution.Status=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Status");
					siteSolution.TypeName=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/TypeName");
					siteSolution.Version=XPathNavigator.GetValue("//Solution[SolutionId='" + node + "']/Version");
					siteSolutions.Add(siteSolution);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSiteSolution", (ex.InnerException ?? ex).Message);
			}
			return siteSolutions;
		}
		
		/// <summary>
		/// Site pages are keyed by SitePageUrl, so two pages with the same URL text get identical
		/// field values. The URL itself is placed in the XPath literal, so a quote in a URL stops
		/// parsing.
		/// </summary>
		private List<SitePage> ParseSitePages(XPathNavigator XPathNavigator)
		{
			List<SitePage> sitePages = new List<SitePage>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//SitePage/SitePageUrl");
				SitePage sitePage;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					sitePage = new SitePage();
					// The key becomes the page URL directly, with no conversion, so this step
					// cannot fail.
					sitePage.SitePageUrl = node.Value;
					sitePage.Id = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/Id");
					// These three web-application lookups are not scoped to the page. Every page
					// gets the values of the document's WebApplication element, so the document is
					// expected to describe one web application.
					sitePage.WebApplicationID = XPathNavigator.GetValue("//WebApplication/Id");
					// Convert.ToInt32 on a string returns 0 for null and throws FormatException
					// for non-numeric text. Such a failure ends the loop before any page is added,
					// because it happens for every page.
					sitePage.JobId=Convert.ToInt32(XPathNavigator.GetValue("//WebApplication/JobId"));
					sitePage.WebApplicationName = XPathNavigator.GetValue("//WebApplication/Title");
					sitePage.SiteCollectionUrl = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/SiteCollectionUrl");
					sitePage.Author = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/Author");
					sitePage.CreatedOn = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/CreatedOn");
					sitePage.LastModified = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/LastModified");
					sitePage.SitePageTitle = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/SitePageTitle");
					sitePage.Size = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/Size");
					sitePage.SiteId = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/SiteId");
					sitePage.WebId = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/WebId");
					sitePage.ServerRelativeUrl = XPathNavigator.GetValue("//SitePage[SitePageUrl='" + node + "']/ServerRelativeUrl");
					sitePages.Add(sitePage);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSitePages", (ex.InnerException ?? ex).Message);
			}
			return sitePages;
		}
		
		/// <summary>
		/// Content databases are keyed by Id text. Every field is kept as a string, so only an
		/// invalid XPath literal or a failing lookup can raise an error here.
		/// </summary>
		private List<ContentDatabase> ParseContentDatabases(XPathNavigator XPathNavigator)
		{
			List<ContentDatabase> contentDatabases = new List<ContentDatabase>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//ContentDatabase/Id");
				ContentDatabase contentDatabase;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					contentDatabase = new ContentDatabase();
					contentDatabase.Name = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/Name");
					// Unlike servers and services, the Id stays a string and is never parsed as a
					// GUID.
					contentDatabase.Id = node.Value;
					contentDatabase.Server = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/Server");
					// The element names ExistsInFarm and AttachedToFarm map to the IsExistsInFarm
					// and IsAttachedToFarm properties.
					contentDatabase.IsExistsInFarm = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/ExistsInFarm");
					contentDatabase.IsAttachedToFarm = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/AttachedToFarm");
					contentDatabase.SiteCount = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/SiteCount");
					contentDatabase.MaximumNumberofSites = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/MaximumNumberofSites");
					contentDatabase.DiskSizeRequiredForBackup = XPathNavigator.GetValue("//ContentDatabase[Id='" + node + "']/DiskSizeRequiredForBackup");
					contentDatabases.Add(contentDatabase);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetContentDBs", (ex.InnerException ?? ex).Message);
			}
			return contentDatabases;
		}
		
		/// <summary>
		/// Site templates are keyed by Title, so templates sharing a title receive identical
		/// fields, including the same ID.
		/// </summary>
		private List<AllSiteTemplate> ParseSiteTemplates(XPathNavigator XPathNavigator)
		{
			List<AllSiteTemplate> siteTemplates = new List<AllSiteTemplate>();
			try
			{
				XPathNodeIterator XPathNodeIterator = XPathNavigator.Select("//SiteWebTemplate/Title");
				AllSiteTemplate siteTemplate;
				foreach (XPathNavigator node in XPathNodeIterator)
				{
					siteTemplate = new AllSiteTemplate();
					siteTemplate.AllowGlobalFeaturesAssociation = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/AllowGlobalFeaturesAssociation");
					// SiteUrl, SiteCollectionUrl and SiteCollectionID come from unscoped // paths,
					// so every template in the list carries the same site context.
					siteTemplate.SiteUrl = XPathNavigator.GetValue("//SiteUrl");
					siteTemplate.SiteCollectionUrl = XPathNavigator.GetValue("//SiteCollectionUrl");
					siteTemplate.SiteCollectionID = XPathNavigator.GetValue("//SiteCollectionID");
					// The job number comes from a document-wide JID element and is converted as in
					// ParseSitePages: 0 for null, an exception for non-numeric text.
					siteTemplate.JobId=Convert.ToInt32(XPathNavigator.GetValue("//JID"));
					siteTemplate.CompatibilityLevel = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/CompatibilityLevel");
					siteTemplate.Description = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/Description");
					siteTemplate.DisplayCategory = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/DisplayCategory");
					siteTemplate.FileterCategory = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/FileterCategory");
					// Title is set from the key node itself, not from a second lookup.
					siteTemplate.Title = node.Value;
					siteTemplate.ImageUrl = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/ImageUrl");
					siteTemplate.IsCustomTemplate = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/IsCustomTemplate");
					siteTemplate.IsFarmWideTemplate = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/IsFarmWideTemplate");
					// Convert.ToBoolean on a string gives false for null and otherwise accepts
					// only "True" or "False", throwing FormatException for other text.
					siteTemplate.IsHidden=Convert.ToBoolean(XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/IsHidden"));
					siteTemplate.IsRootWebonly = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/IsRootWebonly");
					siteTemplate.IssubwebOnly = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/IssubwebOnly");
					siteTemplate.LCID = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/LCID");
					siteTemplate.Name = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/Name");
					siteTemplate.SupportsMultipleUI = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/SupportsMultipleUI");
					// A non-numeric ID throws here and drops this template and all later ones.
					siteTemplate.ID=Convert.ToInt32(XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/ID"));
					siteTemplate.UserLicensingId = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/UserLicensingId");
					siteTemplate.VisibilityFeatureDependencyId = XPathNavigator.GetValue("//SiteWebTemplate[Title='" + node + "']/VisibilityFeatureDependencyId");
					siteTemplates.Add(siteTemplate);
				}
			}
			catch (Exception ex)
			{
				// Failures are logged under the "AddSiteTemplateToDataBase" label, and the
				// templates parsed so far are still returned.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddSiteTemplateToDataBase", (ex.InnerException ?? ex).Message);
			}
			return siteTemplates;
		}
    }
}
