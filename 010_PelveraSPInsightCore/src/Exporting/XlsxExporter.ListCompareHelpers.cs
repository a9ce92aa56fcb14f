/*
 * Supplies the small adapters that XlsxExporter uses when it compares SharePoint list settings and
 * exports them to a workbook. Nine sections cover content types, columns, event receivers, forms,
 * user custom actions, views, workflow associations, permissions and item metadata, and each has
 * the same fourteen members. Static accessors read the list URL, a name or URL, the IsSource flag,
 * the Difference text and an int unique id from a compare view model. Factories wrap compare
 * models in k.* row objects and data models in view models, and instance Report methods forward
 * text to indicator.Message. The static helpers keep no state; only the Report methods need an
 * exporter instance, because they read the indicator field.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region Security functions
        
        
        /// <summary>
        /// Passes the WebPermissionLevel straight to the PermissionLevelViewModel constructor. The
        /// method is static and shares no state, so it can be called before the exporter has an
        /// indicator.
        /// </summary>
        private static PermissionLevelViewModel CreatePermissionLevelViewModel(Models.DataModels.WebPermissionLevel m) { return new PermissionLevelViewModel(m); }

        /// <summary>
        /// Hands the text to indicator.Message unchanged, with no prefix or formatting. Every
        /// Report method in this file has this same body, so which one a caller picks changes
        /// nothing in the output.
        /// </summary>
        private void ReportPermissionStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region ContentType DataImporter

        /// <summary>
        /// This accessor and the three after it each return a single property of the
        /// CompareListContentTypeViewModel as it is stored. A null argument throws
        /// NullReferenceException when the property is read, because none of them check it.
        /// </summary>
        private static string GetContentTypeListUrl(CompareListContentTypeViewModel m) { return m.ListUrl; }

        private static string GetContentTypeName(CompareListContentTypeViewModel m) { return m.ListContentTypeName; }

        private static bool IsContentTypeSource(CompareListContentTypeViewModel m) { return m.IsSource; }

        /// <summary>
        /// Returns the stored Difference string without putting a default in its place, so callers
        /// get null or empty text if the model holds it.
        /// </summary>
        private static string GetContentTypeDifference(CompareListContentTypeViewModel m) { return m.Difference; }

        /// <summary>
        /// Each call constructs a new k.G5zJf from the compare model, so calling it twice with one
        /// model gives two separate objects.
        /// </summary>
        private static k.G5zJf CreateContentTypeCompareRow(CompareListContentTypeViewModel m) { return new k.G5zJf(m); }

        private void ReportContentTypeCompareStatus(string statusText) { indicator.Message(statusText); }

        /// <summary>
        /// The body matches ReportContentTypeCompareStatus, and nothing records whether a message
        /// was a status or a progress report.
        /// </summary>
        private void ReportContentTypeCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Reads ListContentTypeName, the same property GetContentTypeName reads, so both return
        /// the same value for a given model. They are separate methods, so editing one leaves the
        /// other as it is.
        /// </summary>
        private static string GetContentTypeSortName(CompareListContentTypeViewModel m) { return m.ListContentTypeName; }

        private static bool IsContentTypeSortSource(CompareListContentTypeViewModel m) { return m.IsSource; }

        /// <summary>
        /// Returns ListContentTypeUniqueId with no conversion. Whether ids are unique depends on
        /// the values the view models carry, not on this method.
        /// </summary>
        private static int GetContentTypeUniqueId(CompareListContentTypeViewModel m) { return m.ListContentTypeUniqueId; }

        private static ContentTypeViewModel CreateContentTypeViewModel(Models.DataModels.ListContentType m)
        { return new ContentTypeViewModel(m); }

        private void ReportContentTypeStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Calls the same constructor with the same argument as CreateContentTypeViewModel, so the
        /// view and export paths build their view models in the same way.
        /// </summary>
        private static ContentTypeViewModel CreateContentTypeExportViewModel(Models.DataModels.ListContentType m)
        { return new ContentTypeViewModel(m); }

        private void ReportContentTypeExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region FieldColumn DataImporter

        /// <summary>
        /// The column accessors read ListUrl, ListColumnName, IsSource and Difference from
        /// CompareListColumnViewModel, matching the content type section one for one.
        /// </summary>
        private static string GetColumnListUrl(CompareListColumnViewModel m) { return m.ListUrl; }

        private static string GetColumnName(CompareListColumnViewModel m) { return m.ListColumnName; }

        private static bool IsColumnSource(CompareListColumnViewModel m) { return m.IsSource; }

        private static string GetColumnDifference(CompareListColumnViewModel m) { return m.Difference; }

        /// <summary>
        /// Each call builds a new k.q around the compare model.
        /// </summary>
        private static k.q CreateColumnCompareRow(CompareListColumnViewModel m) { return new k.q(m); }

        private void ReportColumnCompareStatus(string statusText) { indicator.Message(statusText); }

        private void ReportColumnCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Returns ListColumnName, the same value GetColumnName gives for the same model.
        /// </summary>
        private static string GetColumnSortName(CompareListColumnViewModel m) { return m.ListColumnName; }

        private static bool IsColumnSortSource(CompareListColumnViewModel m) { return m.IsSource; }

        /// <summary>
        /// Returns ListColumnUniqueId as stored.
        /// </summary>
        private static int GetColumnUniqueId(CompareListColumnViewModel m) { return m.ListColumnUniqueId; }

        private static FieldViewModel CreateFieldViewModel(Models.DataModels.ListColumn m)
        { return new FieldViewModel(m); }

        private void ReportColumnStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Builds a FieldViewModel from a ListColumn in the same way as CreateFieldViewModel.
        /// </summary>
        private static FieldViewModel CreateFieldExportViewModel(Models.DataModels.ListColumn m)
        { return new FieldViewModel(m); }

        private void ReportColumnExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region EventReciever DataImporter

        /// <summary>
        /// The method names here spell EventReceiver, while the types and properties spell Reciever
        /// (ListEventRecieverName, ListEventRecieverUniqueId). A text search using one spelling
        /// will miss the other.
        /// </summary>
        private static string GetEventReceiverListUrl(CompareEventRecieverViewModel m)
        { return m.ListUrl; }

        private static string GetEventReceiverName(CompareEventRecieverViewModel m)
        { return m.ListEventRecieverName; }

        private static bool IsEventReceiverSource(CompareEventRecieverViewModel m)
        { return m.IsSource; }

        private static string GetEventReceiverDifference(CompareEventRecieverViewModel m)
        { return m.Difference; }

        /// <summary>
        /// Builds a new k.u from the compare model on each call.
        /// </summary>
        private static k.u CreateEventReceiverCompareRow(CompareEventRecieverViewModel m)
        { return new k.u(m); }

        private void ReportEventReceiverCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportEventReceiverCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Reads ListEventRecieverName, the same property GetEventReceiverName returns.
        /// </summary>
        private static string GetEventReceiverSortName(CompareEventRecieverViewModel m)
        { return m.ListEventRecieverName; }

        private static bool IsEventReceiverSortSource(CompareEventRecieverViewModel m)
        { return m.IsSource; }

        private static int GetEventReceiverUniqueId(CompareEventRecieverViewModel m)
        { return m.ListEventRecieverUniqueId; }

        private static EventReceiverViewModel CreateEventReceiverViewModel(Models.DataModels.EventReceiver m)
        { return new EventReceiverViewModel(m); }

        private void ReportEventReceiverStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Uses the same EventReceiverViewModel constructor as CreateEventReceiverViewModel.
        /// </summary>
        private static EventReceiverViewModel CreateEventReceiverExportViewModel(Models.DataModels.EventReceiver m)
        { return new EventReceiverViewModel(m); }

        private void ReportEventReceiverExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region ListForm DataImporter

        /// <summary>
        /// List forms are identified by ListFormUrl instead of a name. GetListFormUrl and
        /// GetListFormSortUrl both read that property, so the form URL is both the displayed value
        /// and the sort value.
        /// </summary>
        private static string GetListFormListUrl(CompareListFormViewModel m) { return m.ListUrl; }

        private static string GetListFormUrl(CompareListFormViewModel m) { return m.ListFormUrl; }

        private static bool IsListFormSource(CompareListFormViewModel m) { return m.IsSource; }

        private static string GetListFormDifference(CompareListFormViewModel m) { return m.Difference; }

        /// <summary>
        /// Builds a new k.H2t1qZ from the compare model.
        /// </summary>
        private static k.H2t1qZ CreateListFormCompareRow(CompareListFormViewModel m) { return new k.H2t1qZ(m); }

        private void ReportListFormCompareStatus(string statusText) { indicator.Message(statusText); }

        private void ReportListFormCompareProgress(string statusText)
        { indicator.Message(statusText); }

        private static string GetListFormSortUrl(CompareListFormViewModel m) { return m.ListFormUrl; }

        private static bool IsListFormSortSource(CompareListFormViewModel m) { return m.IsSource; }

        /// <summary>
        /// Returns ListFormUniqueId unchanged.
        /// </summary>
        private static int GetListFormUniqueId(CompareListFormViewModel m) { return m.ListFormUniqueId; }

        private static ListFormViewModel CreateListFormViewModel(Models.DataModels.ListForm m)
        { return new ListFormViewModel(m); }

        private void ReportListFormStatus(string statusText)
        { indicator.Message(statusText); }

        private static ListFormViewModel CreateListFormExportViewModel(Models.DataModels.ListForm m)
        { return new ListFormViewModel(m); }

        private void ReportListFormExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region UserCustomAction export XLSX
        /// <summary>
        /// The list URL comes from ListUrl as in the other sections, but the name properties here
        /// have no List prefix: UserCustomActionName and UserCustomActionUniqueId.
        /// </summary>
        private static string GetUserCustomActionListUrl(CompareUserCustomActionViewModel m)
        { return m.ListUrl; }

        private static string GetUserCustomActionName(CompareUserCustomActionViewModel m)
        { return m.UserCustomActionName; }

        private static bool IsUserCustomActionSource(CompareUserCustomActionViewModel m)
        { return m.IsSource; }

        private static string GetUserCustomActionDifference(CompareUserCustomActionViewModel m)
        { return m.Difference; }

        /// <summary>
        /// Builds a new k.z from the compare model.
        /// </summary>
        private static k.z CreateUserCustomActionCompareRow(CompareUserCustomActionViewModel m)
        { return new k.z(m); }

        private void ReportUserCustomActionCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportUserCustomActionCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Returns UserCustomActionName, the same value GetUserCustomActionName returns.
        /// </summary>
        private static string GetUserCustomActionSortName(CompareUserCustomActionViewModel m)
        { return m.UserCustomActionName; }

        private static bool IsUserCustomActionSortSource(CompareUserCustomActionViewModel m)
        { return m.IsSource; }

        private static int GetUserCustomActionUniqueId(CompareUserCustomActionViewModel m) { return m.UserCustomActionUniqueId; }

        private static UserCustomActionViewModel CreateUserCustomActionViewModel(Models.DataModels.UserCustomAction m)
        { return new UserCustomActionViewModel(m); }

        private void ReportUserCustomActionStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Builds a UserCustomActionViewModel from a UserCustomAction, the same way as
        /// CreateUserCustomActionViewModel.
        /// </summary>
        private static UserCustomActionViewModel CreateUserCustomActionExportViewModel(Models.DataModels.UserCustomAction m)
        { return new UserCustomActionViewModel(m); }

        private void ReportUserCustomActionExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion

        #region ViewFormat DataImporter
        /// <summary>
        /// Like forms, views are identified by a URL, ListViewUrl. The display accessor and the
        /// sort accessor both read it.
        /// </summary>
        private static string GetListViewListUrl(CompareListViewViewModel m) { return m.ListUrl; }

        private static string GetListViewUrl(CompareListViewViewModel m) { return m.ListViewUrl; }

        private static bool IsListViewSource(CompareListViewViewModel m) { return m.IsSource; }

        private static string GetListViewDifference(CompareListViewViewModel m) { return m.Difference; }

        /// <summary>
        /// Builds a new k.aa from the compare model.
        /// </summary>
        private static k.aa CreateListViewCompareRow(CompareListViewViewModel m) { return new k.aa(m); }

        private void ReportListViewCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportListViewCompareProgress(string statusText)
        { indicator.Message(statusText); }

        private static string GetListViewSortUrl(CompareListViewViewModel m) { return m.ListViewUrl; }

        private static bool IsListViewSortSource(CompareListViewViewModel m) { return m.IsSource; }

        /// <summary>
        /// Returns ListViewUniqueId as stored.
        /// </summary>
        private static int GetListViewUniqueId(CompareListViewViewModel m) { return m.ListViewUniqueId; }

        private static ListViewViewModel CreateListViewViewModel(Models.DataModels.ListView m)
        { return new ListViewViewModel(m); }

        private void ReportListViewStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Uses the same ListViewViewModel constructor as CreateListViewViewModel.
        /// </summary>
        private static ListViewViewModel CreateListViewExportViewModel(Models.DataModels.ListView m)
        { return new ListViewViewModel(m); }

        private void ReportListViewExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region WorkflowAssociation DataImporter

        /// <summary>
        /// The workflow association accessors read WorkflowAssociationName and
        /// WorkflowAssociationUniqueId, which have no List prefix, together with ListUrl, IsSource
        /// and Difference.
        /// </summary>
        private static string GetWorkflowAssociationListUrl(CompareWorkflowAssociationViewModel m) { return m.ListUrl; }

        private static string GetWorkflowAssociationName(CompareWorkflowAssociationViewModel m) { return m.WorkflowAssociationName; }

        private static bool IsWorkflowAssociationSource(CompareWorkflowAssociationViewModel m) { return m.IsSource; }

        private static string GetWorkflowAssociationDifference(CompareWorkflowAssociationViewModel m) { return m.Difference; }

        /// <summary>
        /// Builds a new k.ab from the compare model.
        /// </summary>
        private static k.ab CreateWorkflowAssociationCompareRow(CompareWorkflowAssociationViewModel m) { return new k.ab(m); }

        private void ReportWorkflowAssociationCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportWorkflowAssociationCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Reads WorkflowAssociationName, the same value GetWorkflowAssociationName returns.
        /// </summary>
        private static string GetWorkflowAssociationSortName(CompareWorkflowAssociationViewModel m) { return m.WorkflowAssociationName; }

        private static bool IsWorkflowAssociationSortSource(CompareWorkflowAssociationViewModel m) { return m.IsSource; }

        private static int GetWorkflowAssociationUniqueId(CompareWorkflowAssociationViewModel m) { return m.WorkflowAssociationUniqueId; }

        private static WorkflowAssociationViewModel CreateWorkflowAssociationViewModel(Models.DataModels.WorkflowAssociation m) { return new WorkflowAssociationViewModel(m); }

        private void ReportWorkflowAssociationStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Builds a WorkflowAssociationViewModel from the data model, like
        /// CreateWorkflowAssociationViewModel.
        /// </summary>
        private static WorkflowAssociationViewModel CreateWorkflowAssociationExportViewModel(Models.DataModels.WorkflowAssociation m) { return new WorkflowAssociationViewModel(m); }

        private void ReportWorkflowAssociationExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region ListPermission DataImporter

        /// <summary>
        /// The permission accessors read ListUrl, ListPermissionName, IsSource and Difference from
        /// CompareListPermissionViewModel, each returned without change.
        /// </summary>
        private static string GetListPermissionListUrl(CompareListPermissionViewModel m)
        { return m.ListUrl; }

        private static string GetListPermissionName(CompareListPermissionViewModel m)
        { return m.ListPermissionName; }

        private static bool IsListPermissionSource(CompareListPermissionViewModel m)
        { return m.IsSource; }

        private static string GetListPermissionDifference(CompareListPermissionViewModel m)
        { return m.Difference; }

        /// <summary>
        /// Builds a new k.w from the compare model.
        /// </summary>
        private static k.w CreateListPermissionCompareRow(CompareListPermissionViewModel m)
        { return new k.w(m); }

        private void ReportListPermissionCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportListPermissionCompareProgress(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Returns ListPermissionName, the same value GetListPermissionName returns.
        /// </summary>
        private static string GetListPermissionSortName(CompareListPermissionViewModel m)
        { return m.ListPermissionName; }

        private static bool IsListPermissionSortSource(CompareListPermissionViewModel m)
        { return m.IsSource; }

        private static int GetListPermissionUniqueId(CompareListPermissionViewModel m)
        { return m.ListPermissionUniqueId; }

        private static ListPermissionViewModel CreateListPermissionViewModel(Models.DataModels.ListPermission m)
        { return new ListPermissionViewModel(m); }

        private void ReportListPermissionStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Builds a ListPermissionViewModel from a ListPermission in the same way as
        /// CreateListPermissionViewModel.
        /// </summary>
        private static ListPermissionViewModel CreateListPermissionExportViewModel(Models.DataModels.ListPermission m)
        { return new ListPermissionViewModel(m); }

        private void ReportListPermissionExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
        #region ListItemMetaData DataImporter

        /// <summary>
        /// The compare accessors in this section use ListContentMetadata properties. The view model
        /// factories below use ListItemMetaDataViewModel and the ListContentMetaData data model,
        /// which differ in both wording and capitalisation.
        /// </summary>
        private static string GetContentMetadataListUrl(CompareListContentMetadataViewModel m)
        { return m.ListUrl; }

        private static string GetContentMetadataName(CompareListContentMetadataViewModel m)
        { return m.ListContentMetadataName; }

        private static bool IsContentMetadataSource(CompareListContentMetadataViewModel m)
        { return m.IsSource; }

        private static string GetContentMetadataDifference(CompareListContentMetadataViewModel m)
        { return m.Difference; }

        /// <summary>
        /// Builds a new k.t from the compare model.
        /// </summary>
        private static k.t CreateContentMetadataCompareRow(CompareListContentMetadataViewModel m)
        { return new k.t(m); }

        private void ReportContentMetadataCompareStatus(string statusText)
        { indicator.Message(statusText); }

        private void ReportContentMetadataCompareProgress(string statusText)
        { indicator.Message(statusText); }

        private static string GetContentMetadataSortName(CompareListContentMetadataViewModel m)
        { return m.ListContentMetadataName; }

        private static bool IsContentMetadataSortSource(CompareListContentMetadataViewModel m)
        { return m.IsSource; }

        /// <summary>
        /// Returns ListContentMetadataUniqueId unchanged.
        /// </summary>
        private static int GetContentMetadataUniqueId(CompareListContentMetadataViewModel m)
        { return m.ListContentMetadataUniqueId; }

        private static ListItemMetaDataViewModel CreateListItemMetaDataViewModel(Models.DataModels.ListContentMetaData m)
        { return new ListItemMetaDataViewModel(m); }

        private void ReportContentMetadataStatus(string statusText)
        { indicator.Message(statusText); }

        /// <summary>
        /// Calls the same ListItemMetaDataViewModel constructor as CreateListItemMetaDataViewModel.
        /// </summary>
        private static ListItemMetaDataViewModel CreateListItemMetaDataExportViewModel(Models.DataModels.ListContentMetaData m)
        { return new ListItemMetaDataViewModel(m); }

        /// <summary>
        /// Sends the text to indicator.Message. This matches ReportContentMetadataStatus and the
        /// two compare report methods in this section.
        /// </summary>
        private void ReportContentMetadataExportStatus(string statusText)
        { indicator.Message(statusText); }
        #endregion
    }
}
