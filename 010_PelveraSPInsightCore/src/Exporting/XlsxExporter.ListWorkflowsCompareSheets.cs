/*
 * Builds two comparison worksheets for list workflow associations: one summary sheet and one
 * details sheet. It loads every source association with its targets, then every target that has no
 * source, into one flat list of view models. It groups that list by list URL and then by
 * ListWorkflow. The first pass writes one summary block per group, tagged "Same", "Different" or
 * "Details". The second pass, on the next sheet id, reloads full WorkflowAssociation rows for each
 * group. Two flags make the first group create each sheet and later groups append to it, and the
 * two sheets are hyperlinked only after both passes.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using S = DocumentFormat.OpenXml.Spreadsheet;
namespace Pelvera.SPInsight.Core.Exporting
{
    using System.Data.Entity;
    using System.IO;
    using System.Linq.Expressions;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using Pelvera.SPInsight.Core.Exporting;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.ViewModels;
    using k = Pelvera.SPInsight.Core.Models.Common;
    using l = Pelvera.Core.Excel.Model;
    using sl = Pelvera.SPInsight.Core.Excel.Module.Common;
    using sm = Pelvera.Core.Excel.Module.Common;
    using Excel = Pelvera.Core.Excel.Module.File.Xlsx;

    public partial class XlsxExporter
    {

        #region CompareWorkflowAssociation

        /// <summary>
        /// Returns the sheet id after one increment, which is the details sheet's id; for example,
        /// called with 5 it writes the summary to sheet 5 and the details to sheet 6, and returns
        /// 6, even when no group produced any rows.
        /// </summary>
        public async Task<int> CompareWorkflowAssociation(int sheetId, List<bool> cts = null,
            string field = null, string parentWebUrl = null, string webTitle = null, string webAddress = null, string excelPath = null, string searchListName = null)
        {

            List<CompareSourceWorkflowAssociation> sourceWorkflowAssociations = new List<CompareSourceWorkflowAssociation>();
            // Loaded without change tracking, because the rows are only read and copied into view
            // models.
            sourceWorkflowAssociations = await this.dbContext.SourceListWorkflowAssociations.AsNoTracking().ToListAsync();


            List<CompareWorkflowAssociationViewModel> dataSource = new List<CompareWorkflowAssociationViewModel>();

            foreach (CompareSourceWorkflowAssociation sourceWorkflow in sourceWorkflowAssociations)
            {
                CompareWorkflowAssociationViewModel dataModel = new CompareWorkflowAssociationViewModel();
                dataModel.ListId = sourceWorkflow.ListId;
                dataModel.ListName = sourceWorkflow.ListName;
                dataModel.ListUrl = sourceWorkflow.ListUrl;
                dataModel.ListUniqueId = sourceWorkflow.ListUniqueId;
                dataModel.WorkflowAssociationId = sourceWorkflow.WorkflowAssociationId;
                dataModel.WorkflowAssociationName = sourceWorkflow.WorkflowAssociationName;
                dataModel.WorkflowAssociationUniqueId = sourceWorkflow.WorkflowAssociationUniqueId;
                dataModel.ParentWebUrl = sourceWorkflow.ParentWebUrl;
                dataModel.ImageUrl = sourceWorkflow.ImageUrl;
                dataModel.JobId = sourceWorkflow.jobId;
                // Source rows get no Flag or Difference, and IsSource distinguishes them from
                // target rows downstream.
                dataModel.IsSource = true;
                dataSource.Add(dataModel);



                // Sources with a null target collection contribute only their own row.
                if (sourceWorkflow.TargetedWorkflowAssociations != null)
                {
                    // Each source's targets are added right after it, so within a group the source
                    // row comes first; fillText relies on this order.
                    foreach (CompareTargetWorkflowAssociation target in sourceWorkflow.TargetedWorkflowAssociations.ToList())
                    {
                        CompareWorkflowAssociationViewModel dataModel2 = new CompareWorkflowAssociationViewModel();
                        dataModel2.ListId = target.ListId;
                        dataModel2.ListName = target.ListName;
                        dataModel2.ListUrl = target.ListUrl;
                        dataModel2.ListUniqueId = target.ListUniqueId;
                        dataModel2.WorkflowAssociationId = target.WorkflowAssociationId;
                        dataModel2.WorkflowAssociationName = target.WorkflowAssociationName;
                        dataModel2.WorkflowAssociationUniqueId = target.WorkflowAssociationUniqueId;
                        dataModel2.JobId = target.jobId;
                        dataModel2.Flag = target.Flag;
                        dataModel2.Difference = target.Difference;
                        dataModel2.ParentWebUrl = target.ParentWebUrl;
                        dataModel2.ImageUrl = target.ImageUrl;
                        dataModel2.IsSource = false;
                        dataSource.Add(dataModel2);
                    }
                }
            }


            List<CompareTargetWorkflowAssociation> orphanTargets = new List<CompareTargetWorkflowAssociation>();
            // Targets whose SourceWorkflowAssociation is null are appended after all sources, so a
            // group may consist of target rows with no source row at all.
            orphanTargets = await this.dbContext.TargetListWorkflowAssociations.AsNoTracking().Where(m => m.SourceWorkflowAssociation == null).ToListAsync();
            foreach (CompareTargetWorkflowAssociation target in orphanTargets.ToList())
            {
                CompareWorkflowAssociationViewModel viewModel = new CompareWorkflowAssociationViewModel();
                viewModel.ListId = target.ListId;
                viewModel.ListName = target.ListName;
                viewModel.ListUrl = target.ListUrl;
                viewModel.ListUniqueId = target.ListUniqueId;
                viewModel.WorkflowAssociationId = target.WorkflowAssociationId;
                viewModel.WorkflowAssociationName = target.WorkflowAssociationName;
                viewModel.WorkflowAssociationUniqueId = target.WorkflowAssociationUniqueId;
                viewModel.JobId = target.jobId;
                viewModel.Flag = target.Flag;
                viewModel.Difference = target.Difference;
                viewModel.ParentWebUrl = target.ParentWebUrl;
                viewModel.ImageUrl = target.ImageUrl;
                viewModel.IsSource = false;
                dataSource.Add(viewModel);
            }

            List<string> listOfWorkflow = new List<string>();
            bool summarySheetCreated = false;
            bool detailsSheetCreated = false;
            // Both passes iterate this same URL list, so the summary and details blocks come out
            // in the same group order; a null URL may appear and is skipped.
            List<string> listUrl = dataSource.Select(m => m.ListUrl)
                                .Distinct()
                                .ToList();

            foreach (string url in listUrl)
            {
                if (url != null)
                {
                    #region Loading Data

                    // The distinct ListWorkflow values among rows with this URL each form one
                    // group.
                    listOfWorkflow = dataSource.Where(m => m.ListUrl == url)
                                   .Select(m => m.ListWorkflow)
                                   .Distinct()
                                   .ToList();


                    foreach (string listWorkflow in listOfWorkflow)
                    {

                        // Rows whose ListWorkflow is null or empty are never exported.
                        if (listWorkflow != "" && listWorkflow != null)
                        {
                            #region Main List Workflow
                            // Holds the single description word for this group, passed along with
                            // its rows to the sheet writer.
                            List<string> Description = new List<string>();
                            // This filter matches on ListWorkflow and the current list URL.
                            List<bool> WorkFlowFlag = dataSource.Where(m => m.ListWorkflow == listWorkflow && m.ListUrl == url).Select(m => m.IsExist).Distinct().ToList();
                            // A copy of dataSource; the group filters below run on it, so the
                            // group rows match those behind WorkFlowFlag.
                            List<CompareWorkflowAssociationViewModel> viewModels = dataSource.ToList();

                            // Also filtered on ListWorkflow and list URL. Its order follows
                            // dataSource, so index 0 is the source row and index 1 is the first
                            // target when both exist.
                            List<string> fillText = viewModels.Where(m => m.ListWorkflow == listWorkflow && m.ListUrl == url)
                                                      .Select(m => m.Difference)
                                                      .ToList();

                            // Every row of the group, source and targets, is projected in
                            // dataSource order, and its Difference is carried along.
                            List<k.ab> listOfWorkflowList = viewModels.Where(m => m.ListWorkflow == listWorkflow && m.ListUrl == url)
                                                          .Select(m => new k.ab
                                                          {
                                                              a = m.ListWorkflow,
                                                              b = m.ListUrl,
                                                              d = m.ListUniqueId,
                                                              c = m.WorkflowAssociationUniqueId,
                                                              t = m.IsSource,
                                                              changesToName=m.Difference
                                                          }).ToList();

                            // The Count > 0 check guarantees that WorkFlowFlag has at least one
                            // element, because the filter here is the same as the one that built
                            // WorkFlowFlag. This makes WorkFlowFlag[0] safe below.
                            if (listOfWorkflowList.Count > 0)
                            {
                                List<k.ab> reOrderListOfWorkflow = new List<k.ab>();
                                k.ab newObj = new k.ab();
                                // With Count > 0 guaranteed, Count <= 1 means every row in the
                                // group shares one IsExist value. If that value is false, the list
                                // becomes a blank entry followed by only the first row: a group of
                                // [row0, row1] both false turns into [blank, row0], and row1 is
                                // not written.
                                if (WorkFlowFlag.Count <= 1)
                                {
                                    if (WorkFlowFlag[0] == false)
                                    {
                                        reOrderListOfWorkflow.Add(newObj);
                                        reOrderListOfWorkflow.Add(listOfWorkflowList[0]);
                                        listOfWorkflowList = (reOrderListOfWorkflow);
                                    }
                                }
                                // A group with at least two rows is judged by the second row's
                                // Difference, the first target when a source exists.
                                if (fillText.Count > 1)
                                {
                                    if (fillText[1] != null)
                                    {
                                        // Split always returns at least one piece, so count is at
                                        // least 1. Any non-null Difference, even "", leads to
                                        // "Different", and only null leads to "Same".
                                        int count = fillText[1].Split(',').ToArray().Count();
                                        if (count > 0)
                                            Description.Add("Different");
                                        else
                                            Description.Add("Same");
                                    }
                                    else
                                        Description.Add("Same");
                                }
                                else
                                {
                                    // A group with a single row gets "Details" rather than a
                                    // Same/Different verdict.
                                    Description.Add("Details");
                                }

                                // The first group that is written creates the sheet.
                                // Every later group is appended to it.
                                if (!summarySheetCreated)
                                {
                                    summarySheetCreated = true;
                                    // The indicator is wrapped in an Action<string> only when it
                                    // is set; otherwise the writer receives null.
                                    this.UpdateCompareDifferentSheet<k.ab>("List Workflows", sheetId, listOfWorkflowList, SheetType.CompareWorkflowAssociation, indicator != null ? (Action<string>)((processData) => { indicator(processData); }) : null, cts, Description, true);
                                }
                                else
                                {
                                    // Later groups go through the append writer with 1 in place of
                                    // the SheetType passed on creation.
                                    this.UpdateCompareSameSheet<k.ab>("List Workflows", sheetId, listOfWorkflowList, 1, indicator != null ? (Action<string>)((processData) => { indicator(processData); }) : null, cts, Description, true);
                                }

                            }

                            #endregion
                        }
                    }
                    #endregion



                }
            }
            // Moves to the next sheet id for the details sheet; the summary pass is finished by
            // now.
            sheetId++;
            foreach (string url in listUrl)
            {
                if (url != null)
                {

                    #region Loading Data

                    listOfWorkflow = dataSource.Where(m => m.ListUrl == url)
                                   .Select(m => m.ListWorkflow)
                                   .Distinct()
                                   .ToList();

                    #endregion


                    foreach (string listWorkflow in listOfWorkflow)
                    {
                        if (listWorkflow != null && listWorkflow != "")
                        {
                            #region Secondary Details
                            // Never empty: listWorkflow was taken from rows with this URL, so
                            // WorkFlowFlag[0] below always exists.
                            List<bool> WorkFlowFlag = dataSource.Where(m => m.ListWorkflow == listWorkflow && m.ListUrl == url).Select(m => m.IsExist).Distinct().ToList();
                            // The uniqueId values of the group's rows are the keys used to fetch
                            // the full association records.
                            List<int> listWorkflowsUniqueId = dataSource
                                                              .Where(m => m.ListWorkflow == listWorkflow && m.ListUrl == url)
                                                              .Select(m => m.uniqueId)
                                                              .Distinct()
                                                              .ToList();

                            // No ordering is applied, so listOfWorkflow1[0] is whichever matching
                            // row the database returns first, not necessarily the source row.
                            List<WorkflowAssociation> listOfWorkflow1 = await this.dbContext.WorkflowAssociations.AsNoTracking().Where(m => listWorkflowsUniqueId.Contains(m.uniqueId)).ToListAsync();

                            // A group with no matching WorkflowAssociation rows writes nothing to
                            // the details sheet, though it may have a summary block.
                            if (listOfWorkflow1.Count > 0)
                            {
                                List<WorkflowAssociation> reOrderListOfWorkflow = new List<WorkflowAssociation>();
                                // Blank entry placed ahead of the single row, mirroring the
                                // summary pass when every row in the group has IsExist false.
                                WorkflowAssociation newObj = new WorkflowAssociation();
                                if (WorkFlowFlag.Count <= 1)
                                {
                                    if (WorkFlowFlag[0] == false)
                                    {
                                        reOrderListOfWorkflow.Add(newObj);
                                        reOrderListOfWorkflow.Add(listOfWorkflow1[0]);
                                        listOfWorkflow1 = (reOrderListOfWorkflow);
                                    }
                                }

                                // As in the summary pass, the first group that is written
                                // creates the details sheet.
                                if (!detailsSheetCreated)
                                {
                                    detailsSheetCreated = true;
                                    // Each entity is converted by AsFlatViewModels. Unlike the
                                    // summary, no description list is passed, and the last
                                    // argument is false.
                                    this.UpdateCompareDifferentSheet<WorkflowAssociationViewModel>("List Workflow Details", sheetId, listOfWorkflow1
                                        .Select(m => AsFlatViewModels(m)), SheetType.CompareWorkflowAssociation, indicator != null ? (Action<string>)((processData) => { indicator(processData); }) : null, cts, null, false);
                                }
                                else
                                {
                                    // The append call here passes 3 where the summary pass passed
                                    // 1.
                                    this.UpdateCompareSameSheet<WorkflowAssociationViewModel>("List Workflow Details", sheetId, listOfWorkflow1
                                        .Select(m => AsFlatViewModels(m)), 3, indicator != null ? (Action<string>)((processData) => { indicator(processData); }) : null, cts, null, false);
                                }

                            }
                            #endregion

                        }
                    }

                }
            }
            // Runs only after both passes, with the same two sheet names given to the writers
            // above.
            this.CompareHyperlinks("List Workflows", "List Workflow Details");
            // sheetId now holds the details sheet's id, one more than the value passed in.
            int id = sheetId;
            return id;
        }

        #endregion

    }
}
