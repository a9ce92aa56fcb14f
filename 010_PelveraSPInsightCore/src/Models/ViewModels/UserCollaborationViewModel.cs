/*
 * Holds a display copy of a UserCustomAction and compares two such copies property by property.
 * GetDifference returns the display names of the properties whose text differs. It limits the
 * check to the properties named in the static listUserCustomActionProperties when that list is
 * set, and checks all thirteen properties when it is null. GetLiveDifference ignores that list and
 * always compares a fixed set of eleven properties, leaving out ImageUrl and Url. Because the list
 * is static, one setting applies to every comparison in the process until it is changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Every property is a string copied from the data model, so GetDifference and
    /// GetLiveDifference compare plain text values.
    /// </summary>
    public class UserCustomActionViewModel
    {
        /// <summary>
        /// One list is shared by all instances. It holds property names such as "RegistrationId",
        /// not display labels. When it is null, GetDifference compares every property, and when it
        /// is empty, GetDifference compares none.
        /// </summary>
        public static List<String> listUserCustomActionProperties;
        /// <summary>
        /// No null check is made: a null userAction throws a NullReferenceException on the first
        /// read. The exception is caught, logged, and leaves every property null.
        /// </summary>
        public UserCustomActionViewModel(UserCustomAction userAction)
        {
            try
            {
                this.Name = userAction.Name;
                this.Group = userAction.Group;
                this.ImageUrl = userAction.ImageUrl;
                this.Location = userAction.Location;
                this.RegistrationId = userAction.RegistrationId;
                this.RegistrationType = userAction.RegistrationType;
                this.Rights = userAction.Rights;
                this.Scope = userAction.Scope;
                this.ScriptSrc = userAction.ScriptSrc;
                this.Sequence = userAction.Sequence;
                this.Title = userAction.Title;
                this.Url = userAction.Url;
                this.VersionOfUserCustomAction = userAction.VersionOfUserCustomAction;
            }
            catch (Exception ex)
            {
                // The class and method names are passed to the shared error log so the failure can
                // be traced. The partly built object is still returned to the caller.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UserCustomActionViewModel", "UserCustomActionViewModel", ex);
            }
        }

        public String Name { get; set; }
        [DisplayName("Image URL")]
        public String ImageUrl { get; set; }
        public String Location { get; set; }
        public String Group { get; set; }
        [DisplayName("Registration ID")]
        public String RegistrationId { get; set; }
        [DisplayName("Registration Type")]
        public String RegistrationType { get; set; }
        public String Rights { get; set; }
        public String Scope { get; set; }
        public String ScriptSrc { get; set; }
        public String Sequence { get; set; }
        public String Title { get; set; }
        [DisplayName("URL")]
        public String Url { get; set; }
        [DisplayName("Version of user custom action")]
        public String VersionOfUserCustomAction { get; set; }
    }

    public static class UserCustomActionViewModelExtension
    {
        /// <summary>
        /// Signature for a callback that receives one view model and returns nothing.
        /// </summary>
        public delegate void UserCustomActionViewModelCallback(UserCustomActionViewModel userCustomActionSource);
        /// <summary>
        /// Returns the labels of the differing properties in a fixed order: Group, ImageUrl,
        /// Location, Name, Registration ID, Registration Type, Rights, Scope, ScriptSrc, Sequence,
        /// Title, URL/Url, Version of user custom action. The order does not follow the filter
        /// list. For example, with the list {"Url", "Name"}, Names "A" and "B" and equal Urls, the
        /// result is ["Name"]. If either argument is null, reading its properties throws, and
        /// nothing here catches that exception.
        /// </summary>
        public static List<String> GetDifference(this UserCustomActionViewModel userCustomActionSource, UserCustomActionViewModel userCustomActionDestination)
        {
            List<String> columns = new List<String>();
            // Null and empty behave differently. A null list means every property is compared,
            // while an empty list means nothing is compared and an empty result comes back.
            if (UserCustomActionViewModel.listUserCustomActionProperties != null)
            {
                // Contains is an exact, case-sensitive match on the property name. Duplicates in
                // the list do not add duplicate results, because each property is checked once.
                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Group"))
                {
                    // String != compares ordinal text and is null-aware. So null and "" count as
                    // different, and two nulls count as equal.
                    if (userCustomActionSource.Group != userCustomActionDestination.Group)
                    {
                        columns.Add("Group");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("ImageUrl"))
                {
                    if (userCustomActionSource.ImageUrl != userCustomActionDestination.ImageUrl)
                    {
                        columns.Add("ImageUrl");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Location"))
                {
                    if (userCustomActionSource.Location != userCustomActionDestination.Location)
                    {
                        columns.Add("Location");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Name"))
                {
                    if (userCustomActionSource.Name != userCustomActionDestination.Name)
                    {
                        columns.Add("Name");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("RegistrationId"))
                {
                    if (userCustomActionSource.RegistrationId != userCustomActionDestination.RegistrationId)
                    {
                        // The filter key is the property name "RegistrationId", but the result
                        // uses the label "Registration ID". Code that reads the result must expect
                        // the label.
                        columns.Add("Registration ID");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("RegistrationType"))
                {
                    if (userCustomActionSource.RegistrationType != userCustomActionDestination.RegistrationType)
                    {
                        columns.Add("Registration Type");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Rights"))
                {
                    if (userCustomActionSource.Rights != userCustomActionDestination.Rights)
                    {
                        columns.Add("Rights");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Scope"))
                {
                    if (userCustomActionSource.Scope != userCustomActionDestination.Scope)
                    {
                        columns.Add("Scope");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("ScriptSrc"))
                {
                    if (userCustomActionSource.ScriptSrc != userCustomActionDestination.ScriptSrc)
                    {
                        columns.Add("ScriptSrc");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Sequence"))
                {
                    if (userCustomActionSource.Sequence != userCustomActionDestination.Sequence)
                    {
                        columns.Add("Sequence");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Title"))
                {
                    if (userCustomActionSource.Title != userCustomActionDestination.Title)
                    {
                        columns.Add("Title");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("Url"))
                {
                    if (userCustomActionSource.Url != userCustomActionDestination.Url)
                    {
                        // In this filtered branch the reported label is "URL", while the
                        // unfiltered branch below adds "Url" for the same property.
                        columns.Add("URL");
                    }
                }

                if (UserCustomActionViewModel.listUserCustomActionProperties.Contains("VersionOfUserCustomAction"))
                {
                    if (userCustomActionSource.VersionOfUserCustomAction != userCustomActionDestination.VersionOfUserCustomAction)
                    {
                        columns.Add("Version of user custom action");
                    }
                }
            }
            else
            {
                // With no filter list, all thirteen properties are compared in the same order as
                // above.
                if (userCustomActionSource.Group != userCustomActionDestination.Group)
                {
                    columns.Add("Group");
                }

                if (userCustomActionSource.ImageUrl != userCustomActionDestination.ImageUrl)
                {
                    columns.Add("ImageUrl");
                }

                if (userCustomActionSource.Location != userCustomActionDestination.Location)
                {
                    columns.Add("Location");
                }

                if (userCustomActionSource.Name != userCustomActionDestination.Name)
                {
                    columns.Add("Name");
                }

                if (userCustomActionSource.RegistrationId != userCustomActionDestination.RegistrationId)
                {
                    columns.Add("Registration ID");
                }

                if (userCustomActionSource.RegistrationType != userCustomActionDestination.RegistrationType)
                {
                    columns.Add("Registration Type");
                }

                if (userCustomActionSource.Rights != userCustomActionDestination.Rights)
                {
                    columns.Add("Rights");
                }

                if (userCustomActionSource.Scope != userCustomActionDestination.Scope)
                {
                    columns.Add("Scope");
                }

                if (userCustomActionSource.ScriptSrc != userCustomActionDestination.ScriptSrc)
                {
                    columns.Add("ScriptSrc");
                }
                if (userCustomActionSource.Sequence != userCustomActionDestination.Sequence)
                {
                    columns.Add("Sequence");
                }

                if (userCustomActionSource.Title != userCustomActionDestination.Title)
                {
                    columns.Add("Title");
                }

                if (userCustomActionSource.Url != userCustomActionDestination.Url)
                {
                    // This branch reports "Url", not "URL" as the filtered branch does.
                    columns.Add("Url");
                }

                if (userCustomActionSource.VersionOfUserCustomAction != userCustomActionDestination.VersionOfUserCustomAction)
                {
                    columns.Add("Version of user custom action");
                }                
            }
            // An empty list means no difference was found among the properties checked, or that
            // the filter list was empty.
            return columns;
        }

        /// <summary>
        /// Always compares the same eleven properties, whatever listUserCustomActionProperties
        /// holds. ImageUrl and Url are never compared. The labels are the same ones GetDifference
        /// uses for those eleven properties, in the same order. Null arguments throw, as in
        /// GetDifference.
        /// </summary>
        public static List<String> GetLiveDifference(this UserCustomActionViewModel userCustomActionSource, UserCustomActionViewModel userCustomActionDestination)
        {
            List<String> columns = new List<String>();            
            if (userCustomActionSource.Group != userCustomActionDestination.Group)
            {
                columns.Add("Group");
            }           

            if (userCustomActionSource.Location != userCustomActionDestination.Location)
            {
                columns.Add("Location");
            }

            if (userCustomActionSource.Name != userCustomActionDestination.Name)
            {
                columns.Add("Name");
            }

            if (userCustomActionSource.RegistrationId != userCustomActionDestination.RegistrationId)
            {
                columns.Add("Registration ID");
            }

            if (userCustomActionSource.RegistrationType != userCustomActionDestination.RegistrationType)
            {
                columns.Add("Registration Type");
            }

            if (userCustomActionSource.Rights != userCustomActionDestination.Rights)
            {
                columns.Add("Rights");
            }

            if (userCustomActionSource.Scope != userCustomActionDestination.Scope)
            {
                columns.Add("Scope");
            }

            if (userCustomActionSource.ScriptSrc != userCustomActionDestination.ScriptSrc)
            {
                columns.Add("ScriptSrc");
            }
            if (userCustomActionSource.Sequence != userCustomActionDestination.Sequence)
            {
                columns.Add("Sequence");
            }

            if (userCustomActionSource.Title != userCustomActionDestination.Title)
            {
                columns.Add("Title");
            }

            if (userCustomActionSource.VersionOfUserCustomAction != userCustomActionDestination.VersionOfUserCustomAction)
            {
                columns.Add("Version of user custom action");
            }            
            return columns;
        }
    }
}
