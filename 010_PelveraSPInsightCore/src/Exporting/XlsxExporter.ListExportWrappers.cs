using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Threading;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Logging;
using System.Data.Entity;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class ax
        {
            /// <summary>
            /// This is the owning exporter. Its indicator, context and dictionaries are reached
            /// through this field.
            /// </summary>
            private XlsxExporter exporter;

            public ax(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            /// <summary>
            /// Calling this method starts the state machine type jh right away. The returned task
            /// finishes when jh's work completes, and jh carries the arguments and this instance as
            /// fields.
            /// </summary>
            [DebuggerStepThrough]
            public Task ListExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                jh jh = new jh();
                jh.fby = this;
                jh.statisticsdictionary = statisticsdictionary;
                jh.summarydictionary = summarydictionary;
                jh.cts = cts;
                jh.fbx = AsyncTaskMethodBuilder.Create();
                // A state of -1 marks the state machine as not yet started. It must be set before
                // Start, or the first MoveNext resumes at the wrong point.
                jh.fbw = -1;
                // The builder is a struct, so Start runs on a local copy. The Task is still read
                // from the field, because Start takes the state machine by ref and the field stays
                // the live builder.
                AsyncTaskMethodBuilder fbx = jh.fbx;
                fbx.Start<jh>(ref jh);
                return jh.fbx.Task;
            }

            /// <summary>
            /// This follows the same pattern as ListExport, using the state machine ji. Exceptions
            /// surface through the returned task unless ji handles them itself.
            /// </summary>
            [DebuggerStepThrough]
            public Task CompareListExport(CancellationToken cts)
            {
                ji ji = new ji();
                ji.fdf = this;
                ji.cts = cts;
                ji.fde = AsyncTaskMethodBuilder.Create();
                ji.fdd = -1;
                AsyncTaskMethodBuilder fde = ji.fde;
                fde.Start<ji>(ref ji);
                return ji.fde.Task;
            }

            /// <summary>
            /// this method is to convert site Content Types List to Content types view model
            /// </summary>
            /// <param name="listcontentType">listContentType is the object of ListContentType</param>
            /// <returns> returns type cast ContentTypeViewModel </returns>
            private static ContentTypeViewModel ToContentTypeViewModel(ListContentType listcontentType)
            {
                // Each converter is a plain wrapper around the view model constructor, so it can
                // be used as a method group in LINQ Select calls.
                return new ContentTypeViewModel(listcontentType);
            }

            /// <summary>
            /// this method is to convert site list column to Field view model
            /// </summary>
            /// <param name="listcolumn">listcolumn is the object</param>
            /// <returns> returns type casting FieldViewModel</returns>
            private static FieldViewModel ToFieldViewModel(ListColumn listcolumn)
            {
                return new FieldViewModel(listcolumn);
            }

            /// <summary>
            /// this method is to convert list event receivers to eventreceiver view model.
            /// </summary>
            /// <param name="eventreciever">eventreciever is the object of EventReceiver</param>
            /// <returns> returns type casting EventReceiverViewModel</returns>
            private static EventReceiverViewModel ToEventReceiverViewModel(EventReceiver eventreciever)
            {
                return new EventReceiverViewModel(eventreciever);
            }

            /// <summary>
            /// this method is to convert  site list view to listview view model.
            /// </summary>
            /// <param name="listview">listview is the object of ListView</param>
            /// <returns> returns type casting ListViewViewModel</returns>
            private static ListViewViewModel ToListViewViewModel(ListView listview)
            {
                return new ListViewViewModel(listview);
            }

            /// <summary>
            /// this method is to convert site Workflow associations to WorkflowAssociationViewModel
            /// </summary>
            ///<param name="workflowassociation">workflowassociation is the object of WorkflowAssociation</param>
            /// <returns> returns Workflow object casting WorkflowAssociationViewModel</returns>
            private static WorkflowAssociationViewModel ToWorkflowAssociationViewModel(WorkflowAssociation workflowassociation)
            {
                return new WorkflowAssociationViewModel(workflowassociation);
            }

            /// <summary>
            /// this method is to convert List user Custom Action Custom Action to UserCustomActionViewModel
            /// </summary>
            /// <param name="usercustomeraction">usercustomeraction is the object of UserCustomAction</param>
            /// <returns> returns user cusm object casting UserCustomActionViewModel</returns>
            private static UserCustomActionViewModel ToUserCustomActionViewModel(UserCustomAction usercustomeraction)
            {
                return new UserCustomActionViewModel(usercustomeraction);
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.List or not.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns list Key condition equal to SPTreeNodeType.List</returns>
            private static bool IsListNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                // Picks the tree node whose title labels the list. Only the key is compared, so if
                // several entries share the key, the caller's FirstOrDefault takes the first one.
                return m.Key == SPTreeNodeType.List;
            }


            /// <summary>
            /// this method is check whether the List type is  SPTreeNodeType.ListContentType or not.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.ListContentType</returns>
            private static bool IsListContentTypeNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.ListContentType;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.ListColumn.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.ListColumn</returns>
            private static bool IsListColumnNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.ListColumn;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.EventReciever .
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.EventReciever</returns>
            private static bool IsEventReceiverNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.EventReciever;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.ListView.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.ListView</returns>
            private static bool IsListViewNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.ListView;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.WorkflowAssociation.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.WorkflowAssociation</returns>
            private static bool IsWorkflowAssociationNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key== SPTreeNodeType.WorkflowAssociation;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.UserCustomAction.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.UserCustomAction</returns>
            private static bool IsUserCustomActionNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.UserCustomAction;
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.ListForm.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.ListForm </returns>
            private static bool IsListFormNode(KeyValuePair<SPTreeNodeType, string> m)
            {
                return m.Key == SPTreeNodeType.ListForm;
            }

            /// <summary>
            /// this method is to show the indicatior with statustext
            /// </summary>
            /// <param name="statusText">statusText is the string.</param>
            private void ShowStatus(string statusText)
            {
                // This has no null check, so it may only be used as a callback when an indicator
                // exists, as the callers ensure by passing null otherwise.
                exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// this method is check whether the List type is SPTreeNodeType.List.
            /// </summary>
            /// <param name="m">m is the object of KeyValuePair<SPTreeNodeType,string></param>
            /// <returns>returns List Key condition equal to SPTreeNodeType.List</returns>
            private static bool IsListKey(KeyValuePair<SPTreeNodeType, string> m)
            {
                // Same test as IsListNode. Both accept only SPTreeNodeType.List entries.
                return m.Key == SPTreeNodeType.List;
            }
        }
    }
}
