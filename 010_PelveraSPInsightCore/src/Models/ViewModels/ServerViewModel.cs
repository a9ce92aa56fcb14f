/*
 * Builds a display model of one server from its data record and compares two such models property
 * by property. The constructor copies the descriptive strings and takes upgrade and compatibility
 * text from method calls on the record. It also turns the raw role into a ServerRole member name
 * and logs any failure. GetDifference lists which of the ten properties disagree between two
 * models.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class ServerViewModel
    {
        /// <summary>
        /// Assignments run in order, so an exception stops at the failing line: properties above it
        /// keep their copied values and the rest stay null. A null server fails on the first line
        /// and leaves every property unset.
        /// </summary>
        public ServerViewModel(Server server)
        {
            try
            {
                Name = server.Name;
                Address = server.Address;
                DisplayName = server.DisplayName;
                Status = server.Status;
                TypeName = server.TypeName;
                Version = server.Version;
                Upgrade = server.ReturnCanUpgradeStatus();
                Compatiblity = server.GetCompatibility();
                // Enum.Parse here is case-sensitive and accepts a member name or a number string,
                // and ToString gives back the name. A Role of "2" becomes the name of the member
                // with value 2, or stays "2" if none has it. A null or unknown name throws and
                // leaves Role null.
                Role = Enum.Parse(typeof(ServerRole), server.Role).ToString();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ServerViewModel", "ServerViewModel", ex);
            }
        }

        public string Name { get; set; }

        [DisplayName("Display name")]
        public string DisplayName { get; set; }

        /// <summary>
        /// The constructor does not fill this property, so it stays Guid.Empty until a caller
        /// assigns it.
        /// </summary>
        public Guid Id { get; set; }

        public string Compatiblity { get; set; }

        public string Address { get; set; }

        public string Upgrade { get; set; }

        public string Role { get; set; }

        public string Status { get; set; }

        [DisplayName("Type name")]
        public string TypeName { get; set; }

        public string Version { get; set; }
    }

    public static class ServerViewModelExtension
    {
        public delegate void ServerViewModelExtensionCallback(ServerViewModel serverSource);

        /// <summary>
        /// Labels are appended in a fixed order and the list is empty when nothing differs. String
        /// checks are ordinal, so null versus empty, or a change of case only, counts as a
        /// difference. A null argument throws on the first property read.
        /// </summary>
        public static List<string> GetDifference(this ServerViewModel serverOrigin, ServerViewModel serverDestination)
        {
            List<string> diff = new List<string>();

            if (serverOrigin.Address != serverDestination.Address)
            {
                diff.Add("Address");
            }

            if (serverOrigin.Compatiblity != serverDestination.Compatiblity)
            {
                diff.Add("Compatiblity");
            }

            if (serverOrigin.DisplayName != serverDestination.DisplayName)
            {
                diff.Add("Display name");
            }

            if (serverOrigin.Id != serverDestination.Id)
            {
                diff.Add("Id");
            }

            if (serverOrigin.Name != serverDestination.Name)
            {
                diff.Add("Name");
            }

            if (serverOrigin.Role != serverDestination.Role)
            {
                diff.Add("Role");
            }

            if (serverOrigin.Status != serverDestination.Status)
            {
                diff.Add("Status");
            }

            if (serverOrigin.TypeName != serverDestination.TypeName)
            {
                diff.Add("Type name");
            }

            if (serverOrigin.Upgrade != serverDestination.Upgrade)
            {
                diff.Add("Upgrade");
            }

            if (serverOrigin.Version != serverDestination.Version)
            {
                diff.Add("Version");
            }

            return diff;
        }
    }
}
