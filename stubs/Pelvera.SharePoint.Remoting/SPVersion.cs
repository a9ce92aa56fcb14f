// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): SPVersion, the
// version a site reports in its MicrosoftSharePointTeamServices header, its family, and the list
// template numbers of SharePoint.
using System;
using System.Globalization;

namespace Pelvera.SharePoint.Remoting
{
    public enum SPVersionFamily
    {
        /// <summary>A web that answered the SOAP services but sent no version.</summary>
        SoapWeb = 0,
        SP2003 = 6,
        SP2007 = 12,
        SP2010 = 14,
        SP2013 = 15,
        SP2016 = 16
    }

    public partial class SPVersion
    {
        internal SPVersion(string version)
        {
            this.Text = version ?? "";
            Version parsed;
            string first = this.Text.Split(',', ';')[0].Trim();
            if (first.IndexOf('.') < 0)
            {
                first += ".0";
            }
            this.Version = Version.TryParse(first, out parsed) ? parsed : null;
            if (this.Version == null)
            {
                this.Family = SPVersionFamily.SoapWeb;
            }
            else if (this.Version.Major <= 6)
            {
                this.Family = SPVersionFamily.SP2003;
            }
            else if (this.Version.Major >= 16)
            {
                this.Family = SPVersionFamily.SP2016;
            }
            else if (this.Version.Major >= 15)
            {
                this.Family = SPVersionFamily.SP2013;
            }
            else if (this.Version.Major >= 14)
            {
                this.Family = SPVersionFamily.SP2010;
            }
            else
            {
                this.Family = SPVersionFamily.SP2007;
            }
        }

        private string Text { get; set; }
        private Version Version { get; set; }
        public SPVersionFamily Family { get; private set; }
        public int Major { get { return this.Version == null ? 0 : this.Version.Major; } }

        public override string ToString()
        {
            return this.Version == null ? this.Text : this.Version.ToString();
        }
    }

    /// <summary>SharePoint's list template numbers.</summary>
    public enum SPListTemplateType
    {
        InvalidType = -1,
        NoListTemplate = 0,
        GenericList = 100,
        DocumentLibrary = 101,
        Survey = 102,
        Links = 103,
        Announcements = 104,
        Contacts = 105,
        Events = 106,
        Tasks = 107,
        DiscussionBoard = 108,
        PictureLibrary = 109,
        DataSources = 110,
        WebTemplateCatalog = 111,
        UserInformation = 112,
        WebPartCatalog = 113,
        ListTemplateCatalog = 114,
        XMLForm = 115,
        MasterPageCatalog = 116,
        NoCodeWorkflows = 117,
        WorkflowProcess = 118,
        WebPageLibrary = 119,
        CustomGrid = 120,
        SolutionCatalog = 121,
        NoCodePublic = 122,
        ThemeCatalog = 123,
        DataConnectionLibrary = 130,
        WorkflowHistory = 140,
        GanttTasks = 150,
        Meetings = 200,
        Agenda = 201,
        MeetingUser = 202,
        Decision = 204,
        MeetingObjective = 207,
        TextBox = 210,
        ThingsToBring = 211,
        HomePageLibrary = 212,
        Posts = 301,
        Comments = 302,
        Categories = 303,
        IssueTracking = 1100,
        AdminTasks = 1200
    }
}
