/*
 * Writes one worksheet of a user custom action comparison export and returns the next free sheet
 * number. Each distinct list-level view model gets its own titled block: a header row, the source
 * entries that share its ListUrl, then its compare status and target list url. After the list
 * blocks, the top-level site's and the root web's actions are fetched through the exporter's own
 * async helpers and written under their own headers. All output goes to the shared Stream in call
 * order, so cells and rows must be added in the sequence shown here, after AddWorksheet opens the
 * sheet.
 */
using DocumentFormat.OpenXml.Office2010.Excel;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// The cancellation token is passed only to the two fetches; writing the rows does not
        /// check it.
        /// </summary>
        public async Task<int> WriteContents(CancellationToken cts, int sheetId, List<CompareSourceUserCustomAction> SourceUserCustomActionCommand,
            List<CompareUserCustomActionViewModel> SourceListUserCustomActionCommand, List<CompareTargetUserCustomAction> TargetUserCustomActionCommand,
            List<string> SourceListUrl, List<string> TargetListUrl, List<bool> ifListPagePresentInTarget, List<UserCustomAction> sourceUserCustomActionsInSourceList)
        {
            // The top-level site data is fetched before the sheet is added, so if this fetch
            // throws, no worksheet has been started.
            var sourceTopLevelSite = await this.GetTopLevelSiteUserCustomActions(cts);
            // The post-increment names the sheet with the incoming number and returns one higher,
            // e.g. sheetId 3 writes "Sheet3" and the method returns 4.
            this.Stream.AddWorksheet("Sheet" + sheetId++.ToString());

            this.Stream.AppendValueShowHideGridLines("0");
            this.Stream.AppendBlankRow();


            // Holds the unique ids already written, so a later view model with the same id is
            // skipped and each action gets exactly one block.
            var listUserCustomActionUniqueId = new List<int>();
            foreach (CompareUserCustomActionViewModel compareUserCustomActionViewModel in SourceListUserCustomActionCommand)
            {
                if (listUserCustomActionUniqueId.Contains(compareUserCustomActionViewModel.UserCustomActionUniqueId))
                    continue;
                this.Stream.AppendValueInNewSheetExcel(compareUserCustomActionViewModel.UserCustomActionName);
                this.Stream.AppendBlankRow();
                listUserCustomActionUniqueId.Add(compareUserCustomActionViewModel.UserCustomActionUniqueId);
                // UserCustomActionType is a sequence of strings, and its counts of the two marker
                // values decide how many matching source entries are written below.
                var userCustomAction = compareUserCustomActionViewModel.UserCustomActionType;
                // The same nine header cells, including the empty one, are repeated for the site
                // and web sections further down.
                this.Stream.AddCell("User Custom Action");
                this.Stream.AddCell("Title");
                this.Stream.AddCell("Description");
                this.Stream.AddCell("Location");
                this.Stream.AddCell("ScriptSrc");
                this.Stream.AddCell("Script Block");
                this.Stream.AddCell("Command");
                this.Stream.AddCell("");
                this.Stream.AddCell("Source List Url");
                var valueContainsUserCustomAction = userCustomAction.Count(v => v == "UserCustomAction");
                var valueContainsUserCustomFieldParameter = userCustomAction.Count(v => v == "UserCustomFieldParameter");
                // Contains looks for an element equal to the marker repeated four times, not for a
                // substring; when such an element is found, every entry with this ListUrl is
                // written regardless of the counts.
                if (userCustomAction.Contains("UserCustomFieldParameterUserCustomFieldParameterUserCustomFieldParameterUserCustomFieldParameter"))
                {
                    // The rows written are the entries whose ListUrl matches.
                    var userCustomActionsInList = SourceUserCustomActionCommand.FindAll(m => m.ListUrl == compareUserCustomActionViewModel.ListUrl);
                    var userCustomActionLength = userCustomActionsInList.Count;
                    for (int i = 0; i < userCustomActionLength; i++)
                    {
                        WriteValueInSourceSheet(userCustomActionsInList[i]);
                    }
                }
                else if (valueContainsUserCustomAction >= 1 || valueContainsUserCustomFieldParameter >= 1)
                {
                    if (valueContainsUserCustomAction >= 1 && valueContainsUserCustomFieldParameter >= 1)
                    {
                        // For example, two "UserCustomAction" entries and one
                        // "UserCustomFieldParameter" entry write up to the first three entries of this list.
                        var userCustomActionsInList = SourceUserCustomActionCommand.FindAll(m => m.ListUrl == compareUserCustomActionViewModel.ListUrl);
                        // Math.Min keeps the index inside the list when the markers outnumber the
                        // matching entries.
                        var userCustomActionLength = Math.Min(valueContainsUserCustomAction + valueContainsUserCustomFieldParameter, userCustomActionsInList.Count);
                        for (int i = 0; i < userCustomActionLength; i++)
                        {
                            WriteValueInSourceSheet(userCustomActionsInList[i]);
                        }
                    }
                    else if (valueContainsUserCustomAction >= 2 && valueContainsUserCustomFieldParameter < 1)
                    {
                        var userCustomActionsInList = SourceUserCustomActionCommand.FindAll(m => m.ListUrl == compareUserCustomActionViewModel.ListUrl);
                        var userCustomActionLength = userCustomActionsInList.Count;
                        for (int i = 0; i < userCustomActionLength; i++)
                        {
                            WriteValueInSourceSheet(userCustomActionsInList[i]);
                        }
                    }
                    else
                    {
                        var userCustomActionsInList = SourceUserCustomActionCommand.FindAll(m => m.ListUrl == compareUserCustomActionViewModel.ListUrl);
                        var userCustomActionLength = Math.Min(valueContainsUserCustomAction + valueContainsUserCustomFieldParameter, userCustomActionsInList.Count);
                        for (int i = 0; i < userCustomActionLength; i++)
                        {
                            WriteValueInSourceSheet(userCustomActionsInList[i]);
                        }
                    }
                }
                else
                {
                    // With neither marker present, only the first entry of this list is written.
                    var userCustomActionsInList = SourceUserCustomActionCommand.FindAll(m => m.ListUrl == compareUserCustomActionViewModel.ListUrl);
                    // The count guard keeps index 0 from throwing when no entry matches this
                    // ListUrl.
                    if (userCustomActionsInList.Count != 0)
                        WriteValueInSourceSheet(userCustomActionsInList[0]);
                }
                this.Stream.AppendBlankRow();

                // After the entries, two label and value rows give the view model's compare status
                // and its target list url, and two blank rows then separate it from the next
                // block.
                this.Stream.AppendValueInNewSheetExcel("Compare Status ");
                this.Stream.AppendCell(compareUserCustomActionViewModel.CompareStatus);
                this.Stream.AppendValueInNewSheetExcel("Target List Url ");
                this.Stream.AppendCell(compareUserCustomActionViewModel.TargetListUrl);
                this.Stream.AppendBlankRow();
                this.Stream.AppendBlankRow();
            }

            // The section title is the first top-level action's Title, or empty when there is
            // none; the Length check prevents indexing an empty array.
            this.Stream.AppendValueInNewSheetExcel(sourceTopLevelSite.UserCustomActions.Length != 0 ? sourceTopLevelSite.UserCustomActions[0].Title : "");
            this.Stream.AppendBlankRow();

            this.Stream.AddCell("Top Level Site User Custom Action");
            this.Stream.AddCell("Title");
            this.Stream.AddCell("Description");
            this.Stream.AddCell("Location");
            this.Stream.AddCell("ScriptSrc");
            this.Stream.AddCell("Script Block");
            this.Stream.AddCell("Command");
            this.Stream.AddCell("");
            this.Stream.AddCell("Source List Url");
            // The blank row after the rows is added only when rows exist, unlike the root web
            // section below, which always appends one.
            if (sourceTopLevelSite.UserCustomActionsLength != 0)
            {
                for (int i = 0; i < sourceTopLevelSite.UserCustomActions.Length; i++)
                {
                    WriteValueInSourceSheet(sourceTopLevelSite.UserCustomActions[i]);
                }
                this.Stream.AppendBlankRow();
            }


            // Root web actions are fetched only after the list and top-level site sections have
            // been written.
            var sourceWebUserCustomActions = await this.GetWebUserCustomActions(cts);
            this.Stream.AppendValueInNewSheetExcel(sourceWebUserCustomActions.UserCustomActions.Length != 0 ? sourceWebUserCustomActions.UserCustomActions[0].Title : "");
            this.Stream.AppendBlankRow();
            this.Stream.AddCell("Root Web User Custom Action");
            this.Stream.AddCell("Title");
            this.Stream.AddCell("Description");
            this.Stream.AddCell("Location");
            this.Stream.AddCell("ScriptSrc");
            this.Stream.AddCell("Script Block");
            this.Stream.AddCell("Command");
            this.Stream.AddCell("");
            this.Stream.AddCell("Source List Url");
            if (sourceWebUserCustomActions.UserCustomActionsLength != 0)
            {
                for (int i = 0; i < sourceWebUserCustomActions.UserCustomActions.Length; i++)
                {
                    WriteValueInSourceSheet(sourceWebUserCustomActions.UserCustomActions[i]);
                }
            }
            this.Stream.AppendBlankRow();

            // Returns the already incremented number, so the caller's next sheet does not reuse
            // this sheet's name.
            return sheetId;
        }
    }
}
