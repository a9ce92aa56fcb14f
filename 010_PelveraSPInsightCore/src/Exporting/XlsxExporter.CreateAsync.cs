/*
 * Fills worksheets of an export workbook by handing each data set to UpdateCompareDifferentSheet
 * with a sheet title, a sheet number, the rows, a sheet type and an optional progress callback.
 * DeploymentDifferencesCreateAsync builds its rows from the _farms and _informations fields and
 * from feature definitions queried through _context. It writes one sheet per distinct feature
 * definition id. CreateAsync takes ready-made view model collections from the caller and writes
 * them to fixed sheet numbers 2 to 27. Neither method awaits anything, so each does all its work
 * before returning a completed task.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
	public partial class XlsxExporter : IDisposable
	{
		/// <summary>
		/// Writes the farms to sheet 2, then one sheet per distinct feature definition id, starting
		/// at sheet 3.
		/// </summary>
		private async Task DeploymentDifferencesCreateAsync(CancellationToken cts)
		{
			// Cancellation is checked only here; once the farm sheet starts, the token is just
			// passed on to each sheet call.
			if (cts.IsCancellationRequested)
			{
				return;
			}
			// The progress callback is null when there is no indicator; otherwise it forwards each
			// status text to indicator.Message.
			UpdateCompareDifferentSheet<FarmViewModel>("Farms", 2, (from f in _farms
			select new FarmViewModel(f)).ToList(), XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
			// Gathers feature definitions for every job in _informations, so the same definition
			// id can appear once per job.
			List<FeatureDefinitionViewModel> all = new List<FeatureDefinitionViewModel>();
			foreach (SPTreeNodeInformation info2 in _informations)
			{
				SPTreeNodeInformation info = info2;
				// Runs one untracked query per job, filtering on the owning farm's JobId, and
				// lists the results before wrapping each entity in a view model.
				all.AddRange((from f in _context.FeatureDefinitions.AsNoTracking()
				where f.Farm.JobId == info.JobId
				select f).ToList().Select((FeatureDefinition f) => new FeatureDefinitionViewModel(f)));
			}
			List<Guid> featureDefinitionIds = all.Select((FeatureDefinitionViewModel f) => f.Id).ToList();
			// Removes duplicate ids. For example, with ids A, A, B from two jobs, the set holds A
			// and B, giving two sheets instead of three.
			HashSet<Guid> featureDefinitionIdsHash = new HashSet<Guid>(featureDefinitionIds);
			// Sheet 2 already holds the farms, so the per-id sheets start at 3 and go up by one
			// for each distinct id.
			int sheetNumber = 3;
			int i = 0;
			foreach (Guid item in featureDefinitionIdsHash)
			{
				// The first id gets a Normal sheet. Every later id gets a Diff sheet. Each sheet
				// gets every gathered definition with that id, one per job that has it: in the A,
				// A, B example, sheet 3 is Normal with two rows and sheet 4 is Diff with one row.
				if (0 == i)
				{
					UpdateCompareDifferentSheet<FeatureDefinitionViewModel>("Feature Defintions", sheetNumber, (from f in all
					where f.Id == item
					select f).ToList(), XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				}
				else
				{
					UpdateCompareDifferentSheet<FeatureDefinitionViewModel>("Feature Defintions", sheetNumber, (from f in all
					where f.Id == item
					select f).ToList(), XlsxExporter.SheetType.Diff, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				}
				i++;
				// Both counters go up together. i only marks the first pass, and sheetNumber is
				// always i + 3.
				sheetNumber++;
			}
		}

		/// <summary>
		/// Writes each collection the caller passes in to its own sheet, in a fixed order with
		/// fixed sheet numbers. The sheet for each collection does not depend on its contents.
		/// </summary>
		public async Task CreateAsync(Dictionary<string, string> summarydictionary, CancellationToken cts, IEnumerable<FarmViewModel> farms, IEnumerable<FeatureDefinitionViewModel> featuredefinitions, IEnumerable<ServerViewModel> servers, IEnumerable<ServiceViewModel> services, IEnumerable<SolutionViewModel> solutions, List<WebApplicationViewModel> webApplications, IEnumerable<ContentDBViewModel> contentDBs, IEnumerable<FeatureViewModel> farmfeatures, IEnumerable<SiteCollectionViewModel> siteCollections, IEnumerable<ListtemplateViewModel> listtemplates, IEnumerable<WebtemplateViewModel> webtemplates, IEnumerable<SolutionViewModel> features, IEnumerable<WebViewModel> webs, IEnumerable<FeatureViewModel> siteFeatures, IEnumerable<FieldViewModel> siteColumns, IEnumerable<GroupViewModel> siteColumnsGroup, IEnumerable<ContentTypeViewModel> siteContentTypes, IEnumerable<WebPartsViewModel> webParts, IEnumerable<ListViewModel> lists, IEnumerable<ContentTypeViewModel> listContentTypes, IEnumerable<FieldViewModel> listFields, IEnumerable<EventReceiverViewModel> eventReceivers, IEnumerable<UserCustomActionViewModel> userCustomActions, IEnumerable<WorkflowAssociationViewModel> workflowAssociations, IEnumerable<ListFormViewModel> listForms, IEnumerable<ListViewViewModel> views)
		{
			DataTable data = new DataTable();
			DataTableReader reader = new DataTableReader(data);
			// If cancellation was requested before the call, no sheet is written. After this check
			// the token is only handed to each sheet call.
			if (!cts.IsCancellationRequested)
			{
				// Each call builds the same optional progress callback, which forwards status text
				// to indicator.Message when an indicator exists.
				UpdateCompareDifferentSheet<FarmViewModel>("Farm", 2, farms, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				// The feature definitions are listed before the call, as in
				// DeploymentDifferencesCreateAsync, where a list is also passed for this sheet
				// type.
				UpdateCompareDifferentSheet<FeatureDefinitionViewModel>("Feature Defintions", 3, featuredefinitions.ToList(), XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ServerViewModel>("Servers", 4, servers, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ServiceViewModel>("Services", 5, services, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				// Solutions use the Solution sheet type. Every other collection here except
				// features at sheet 13 uses Normal.
				UpdateCompareDifferentSheet<SolutionViewModel>("Solutions", 6, solutions, XlsxExporter.SheetType.Solution, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<WebApplicationViewModel>("Web Applications", 7, webApplications, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ContentDBViewModel>("Content DBs", 8, contentDBs, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<FeatureViewModel>("Farm Features", 9, farmfeatures, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<SiteCollectionViewModel>("Site Collections", 10, siteCollections, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ListtemplateViewModel>("List Defintions", 11, listtemplates, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<WebtemplateViewModel>("Web Templates", 12, webtemplates, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				// The features collection holds SolutionViewModel rows, so it uses the Solution
				// sheet type like sheet 6. It is listed before the call.
				UpdateCompareDifferentSheet<SolutionViewModel>("Farm Solutions", 13, features.ToList(), XlsxExporter.SheetType.Solution, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<WebViewModel>("Site Sub Sites", 14, webs, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<FeatureViewModel>("Site Features", 15, siteFeatures, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<FieldViewModel>("Site Columns", 16, siteColumns, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<GroupViewModel>("Site Columns Group", 17, siteColumnsGroup, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ContentTypeViewModel>("Site Content Types", 18, siteContentTypes, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<WebPartsViewModel>("Web Parts", 19, webParts, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ListViewModel>("Lists", 20, lists, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ContentTypeViewModel>("List Content Types", 21, listContentTypes, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<FieldViewModel>("List Columns", 22, listFields, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<EventReceiverViewModel>("Event Receivers", 23, eventReceivers, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<UserCustomActionViewModel>("Custom Actions", 24, userCustomActions, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<WorkflowAssociationViewModel>("Workflow Associations", 25, workflowAssociations, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				UpdateCompareDifferentSheet<ListFormViewModel>("List Forms", 26, listForms, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
				// The last of 26 sheet calls. The numbers run consecutively from 2 to 27 in call
				// order.
				UpdateCompareDifferentSheet<ListViewViewModel>("List Views", 27, views, XlsxExporter.SheetType.Normal, (indicator != null) ? new Action<string>(statusText => indicator.Message(statusText)) : null, cts);
			}
		}
	}
}
