/*
 * Serialises one SharePoint group into a Group element on a writer supplied by the caller, writing
 * each property as a child element through the WriteElement extension. The writer must be at a
 * point where a child element is allowed. GetGroup opens its own element and closes it in finally,
 * so it can be called once for each group in a sequence. Failures are logged and not rethrown, so
 * a group may be written with only some of its children.
 */
using System;
using System.Xml;
using Microsoft.SharePoint;
using AgentCore;


namespace DataCollection
{

    internal class GroupCollector
    {
        private SPGroup _group;

        /// <summary>
        /// Constant false; GetGroup writes this value and does not read one from the group.
        /// </summary>
        public bool IsHiddenInUI
        {
            get { return false; }
        }
        public void GetGroup(SPGroup Group, XmlWriter _messageWriter)
        {
            try
            {
                _group = Group;

                _messageWriter.WriteStartElement("Group");

                _messageWriter.WriteElement<bool>("AllowMembersEditMembership", Group.AllowMembersEditMembership);
                _messageWriter.WriteElement<bool>("AllowRequestToJoinLeave", Group.AllowRequestToJoinLeave);
                _messageWriter.WriteElement<bool>("AutoAcceptRequestToJoinLeave", Group.AutoAcceptRequestToJoinLeave);
                _messageWriter.WriteElement<bool>("CanCurrentUserEditMembership", Group.CanCurrentUserEditMembership);
                _messageWriter.WriteElement<bool>("CanCurrentUserManageGroup", Group.CanCurrentUserManageGroup);
                _messageWriter.WriteElement<bool>("CanCurrentUserViewMembership", Group.CanCurrentUserViewMembership);
                _messageWriter.WriteElement<bool>("ContainsCurrentUser", Group.ContainsCurrentUser);
                _messageWriter.WriteElement<String>("Description", Group.Description);
                _messageWriter.WriteElement<String>("DistributionGroupAlias", Group.DistributionGroupAlias);
                _messageWriter.WriteElement<String>("DistributionGroupEmail", Group.DistributionGroupEmail);
                _messageWriter.WriteElement<String>("DistributionGroupErrorMessage", Group.DistributionGroupErrorMessage);
                _messageWriter.WriteElement<bool>("ExplicitlyContainsCurrentUser", Group.ExplicitlyContainsCurrentUser);
                _messageWriter.WriteElement<int>("ID", Group.ID);
                _messageWriter.WriteElement<bool>("IsHiddenInUI", this.IsHiddenInUI);
                _messageWriter.WriteElement<String>("LoginName", Group.LoginName);
                _messageWriter.WriteElement<String>("Name", Group.Name);
                _messageWriter.WriteElement<bool>("OnlyAllowMembersViewMembership", Group.OnlyAllowMembersViewMembership);
                // Each property getter runs before WriteElement is entered. A throwing getter, or
                // a null Owner or ParentWeb here, therefore lands in the outer catch and skips
                // every child after it.
                _messageWriter.WriteElement<int>("Owner", Group.Owner.ID);
                _messageWriter.WriteElement<String>("ParentWeb", Group.ParentWeb.Url.ToString());
                _messageWriter.WriteElement<string>("RequestToJoinLeaveEmailSetting", Group.RequestToJoinLeaveEmailSetting);
                // Users has its own try so that a failing count still yields a Users element,
                // holding the exception message in place of a number.
                try
                {
                    _messageWriter.WriteElement<int>("Users", Group.Users.Count);
                }
                catch (Exception ex)
                { _messageWriter.WriteElement<String>("Users", ex.Message); }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("GroupCollector", "GetGroup", ex.Message);
            }
            finally
            {
                // Closes Group even after a logged failure, so later writes are not nested inside
                // it.
                _messageWriter.WriteEndElement();
            }
        }
    }

    
}
