namespace Pelvera.SPInsight.Core.Models.DataModels
{
    using System;
    using System.Data.Entity;
    using System.Data.SqlClient;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Represents Notificaiton Type
    /// </summary>
    public enum NotificationType { Report = 0, LiveCompare = 1, Export = 2, Publish = 3, Email = 4 };

    /// <summary>
    /// Type of SP Farm
    /// </summary>
    public enum SPFarmType { Select, Production, UAT, Development, Test, QA, OnPremises, OnlineCrossFarm, OnlineOffice365, OnlineSharePoint, SPAppFarm, SPFrontEndFarm, SPSearchFarm, SPUserProfileFarm, SharePoint2013, Source, Standalone };

    /// <summary>
    /// Constants for ServerRole
    /// </summary>
    public enum ServerRole { Invalid, WebFrontEnd, ApplicationServer, SingleServer };
}
