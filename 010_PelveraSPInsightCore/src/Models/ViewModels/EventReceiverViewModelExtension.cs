/*
 * Compares two event receiver view models and reports which properties differ, as a list of
 * readable labels in a fixed order. GetDifference honours an optional static filter,
 * EventReceiverViewModel.eventRecieverCollection, which is shared by every caller: when it is set,
 * only the properties whose names it contains are compared, and when it is null all nine are.
 * GetLiveDifference ignores that filter and always checks the same seven properties. Neither
 * method changes its arguments, and each call builds a new list.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public static class EventReceiverViewModelExtension
    {
        public delegate void EventReceiverViewModelExtensionCallback(EventReceiverViewModel EventreceiverSource);

        /// <summary>
        /// Each check pairs a filter entry, written as the property name, with a display label that
        /// may differ. For example, "ContextItemUrl" gates "Context Item URL" and "Url" gates
        /// "URL". Suppose the filter holds Name and Url, and the two models differ in Name and
        /// Type: the result is just Name, because Type is not selected. A filter that is non-null
        /// but empty selects nothing and yields an empty list. Both arguments must be non-null,
        /// because every check reads their properties.
        /// </summary>
        public static List<string> GetDifference(this EventReceiverViewModel EventreceiverOrigin, EventReceiverViewModel EventreceiverDestination)
        {
            List<string> nameOfDifferences = new List<string>();

            if (EventReceiverViewModel.eventRecieverCollection != null)
            {
                if (EventReceiverViewModel.eventRecieverCollection.Contains("ContextItemUrl") == true && EventreceiverOrigin.ContextItemUrl != EventreceiverDestination.ContextItemUrl)
                    nameOfDifferences.Add("Context Item URL");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Credential") == true && EventreceiverOrigin.Credential != EventreceiverDestination.Credential)
                    nameOfDifferences.Add("Credential");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Data") == true && EventreceiverOrigin.Data != EventreceiverDestination.Data)
                    nameOfDifferences.Add("Data");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Filter") == true && EventreceiverOrigin.Filter != EventreceiverDestination.Filter)
                    nameOfDifferences.Add("Filter");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("HostType") == true && EventreceiverOrigin.HostType != EventreceiverDestination.HostType)
                    nameOfDifferences.Add("Host Type");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Name") == true && EventreceiverOrigin.Name != EventreceiverDestination.Name)
                    nameOfDifferences.Add("Name");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Synchronization") == true && EventreceiverOrigin.Synchronization != EventreceiverDestination.Synchronization)
                    nameOfDifferences.Add("Synchronization");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Type") == true && EventreceiverOrigin.Type != EventreceiverDestination.Type)
                    nameOfDifferences.Add("Type");

                if (EventReceiverViewModel.eventRecieverCollection.Contains("Url") == true && EventreceiverOrigin.Url != EventreceiverDestination.Url)
                    nameOfDifferences.Add("URL");
            }
            else
            {
                // With no filter, all nine properties are compared in the same order and with the
                // same labels as the filtered branch, so the two branches must be edited together
                // to give matching results.
                if (EventreceiverOrigin.ContextItemUrl != EventreceiverDestination.ContextItemUrl)
                    nameOfDifferences.Add("Context Item URL");

                if (EventreceiverOrigin.Credential != EventreceiverDestination.Credential)
                    nameOfDifferences.Add("Credential");

                if (EventreceiverOrigin.Data != EventreceiverDestination.Data)
                    nameOfDifferences.Add("Data");

                if (EventreceiverOrigin.Filter != EventreceiverDestination.Filter)
                    nameOfDifferences.Add("Filter");

                if (EventreceiverOrigin.HostType != EventreceiverDestination.HostType)
                    nameOfDifferences.Add("Host Type");

                if (EventreceiverOrigin.Name != EventreceiverDestination.Name)
                    nameOfDifferences.Add("Name");

                if (EventreceiverOrigin.Synchronization != EventreceiverDestination.Synchronization)
                    nameOfDifferences.Add("Synchronization");

                if (EventreceiverOrigin.Type != EventreceiverDestination.Type)
                    nameOfDifferences.Add("Type");

                if (EventreceiverOrigin.Url != EventreceiverDestination.Url)
                    nameOfDifferences.Add("URL");
            }

            return nameOfDifferences;
        }

        /// <summary>
        /// This method never reads the static filter, so setting the filter does not change its
        /// result. ContextItemUrl and Url are not checked here, so two models that differ only in
        /// those give an empty list. Both arguments must be non-null.
        /// </summary>
        public static List<string> GetLiveDifference(this EventReceiverViewModel EventreceiverOrigin, EventReceiverViewModel EventreceiverDestination)
        {
            List<string> nameOfDifferences = new List<string>();

            if (EventreceiverOrigin.Credential != EventreceiverDestination.Credential)
                nameOfDifferences.Add("Credential");

            if (EventreceiverOrigin.Data != EventreceiverDestination.Data)
                nameOfDifferences.Add("Data");

            if (EventreceiverOrigin.Filter != EventreceiverDestination.Filter)
                nameOfDifferences.Add("Filter");

            if (EventreceiverOrigin.HostType != EventreceiverDestination.HostType)
                nameOfDifferences.Add("Host Type");

            if (EventreceiverOrigin.Name != EventreceiverDestination.Name)
                nameOfDifferences.Add("Name");

            if (EventreceiverOrigin.Synchronization != EventreceiverDestination.Synchronization)
                nameOfDifferences.Add("Synchronization");

            if (EventreceiverOrigin.Type != EventreceiverDestination.Type)
                nameOfDifferences.Add("Type");

            return nameOfDifferences;
        }
    }
}
