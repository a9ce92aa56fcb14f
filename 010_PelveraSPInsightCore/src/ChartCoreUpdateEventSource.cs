/*
 * Raises three chart-refresh events and one audit-settings event for whoever subscribes.
 * Subscribers attach and detach through add/remove accessors that swap the backing delegate fields
 * with a lock-free compare-exchange loop. Each Update method then invokes its field's current
 * delegate with freshly built event arguments. Chart events carry an empty
 * LineChartUpdateEventArgs, while the audit event carries an AuditUpdateEventArgs whose values are
 * fixed once it is constructed.
 */
namespace Pelvera.SPInsight.Core
{
    using System;

    public class ChartCoreUpdateEventSource
    {
        /// <summary>
        /// Each backing field holds the combined invocation list for one event, or null when nobody
        /// is subscribed; only the accessors below write them.
        /// </summary>
        private ChartCoreValueUpdater _chartUpdater = null;
        private ChartCoreValueUpdater _pieChartUpdater = null;
        private ChartCoreValueUpdater _usersDataUpdater = null;
        private AuditSettingsValueUpdater _auditUpdater = null;
        /// <summary>
        /// Add and remove rebuild the delegate and publish it with Interlocked.CompareExchange
        /// rather than a lock, so concurrent subscriptions do not overwrite each other.
        /// </summary>
        public event ChartCoreValueUpdater ChartUpdater
        {
            add
            {
                // Snapshot of the current list; the loop retries from whatever value the exchange
                // reports if this snapshot goes stale.
                ChartCoreValueUpdater action = _chartUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    // Delegate.Combine returns a new delegate and leaves comparand untouched;
                    // combining onto null just yields value, so the first subscriber needs no
                    // special case.
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Combine(comparand, value);
                    // The field is replaced only if it still equals comparand, and the prior value
                    // is returned. If thread A reads X, then thread B stores X+b before A
                    // exchanges, A receives X+b, which is not X, so A loops and combines onto X+b
                    // and B's handler is kept.
                    action = System.Threading.Interlocked.CompareExchange(ref _chartUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
            remove
            {
                ChartCoreValueUpdater action = _chartUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    // Delegate.Remove drops the last occurrence of value's list; if value is
                    // absent the list comes back unchanged, and removing the only handler yields
                    // null.
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Remove(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _chartUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
        }
        /// <summary>
        /// Same compare-exchange pattern as ChartUpdater, applied to the pie chart field.
        /// </summary>
        public event ChartCoreValueUpdater PieChartUpdater
        {
            add
            {
                ChartCoreValueUpdater action = _pieChartUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Combine(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _pieChartUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
            remove
            {
                ChartCoreValueUpdater action = _pieChartUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Remove(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _pieChartUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
        }
        /// <summary>
        /// Same pattern for the users-data field.
        /// </summary>
        public event ChartCoreValueUpdater UsersDataUpdater
        {
            add
            {
                ChartCoreValueUpdater action = _usersDataUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Combine(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _usersDataUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
            remove
            {
                ChartCoreValueUpdater action = _usersDataUpdater;
                ChartCoreValueUpdater comparand;
                do
                {
                    comparand = action;
                    ChartCoreValueUpdater updater3 = (ChartCoreValueUpdater)Delegate.Remove(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _usersDataUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
        }

        /// <summary>
        /// Same pattern for the audit field, typed with AuditSettingsValueUpdater.
        /// </summary>
        public event AuditSettingsValueUpdater auditUpdater
        {
            add
            {
                AuditSettingsValueUpdater action = _auditUpdater;
                AuditSettingsValueUpdater comparand;
                do
                {
                    comparand = action;
                    AuditSettingsValueUpdater updater3 = (AuditSettingsValueUpdater)Delegate.Combine(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _auditUpdater, updater3, comparand);
                }
                while (action != comparand);

            }
            remove
            {
                AuditSettingsValueUpdater action = _auditUpdater;
                AuditSettingsValueUpdater comparand;
                do
                {
                    comparand = action;
                    AuditSettingsValueUpdater updater3 = (AuditSettingsValueUpdater)Delegate.Remove(comparand, value);
                    action = System.Threading.Interlocked.CompareExchange(ref _auditUpdater, updater3, comparand);
                }
                while (action != comparand);
            }
        }
        /// <summary>
        /// Invokes every ChartUpdater handler synchronously on the caller's thread in subscription
        /// order, passing this as sender; with no subscribers nothing happens.
        /// </summary>
        public void UpdateDashBoardChart()
        {
            if (_chartUpdater != null)
                _chartUpdater(this, new LineChartUpdateEventArgs());
        }
        /// <summary>
        /// Same as UpdateDashBoardChart but for PieChartUpdater subscribers, again with empty
        /// arguments.
        /// </summary>
        public void UpdateDashBoardPieChart()
        {
            if (_pieChartUpdater != null)
                _pieChartUpdater(this, new LineChartUpdateEventArgs());
        }
        /// <summary>
        /// Same for UsersDataUpdater subscribers.
        /// </summary>
        public void UpdateUsersDataChart()
        {
            if (_usersDataUpdater != null)
                _usersDataUpdater(this, new LineChartUpdateEventArgs());
        }
        /// <summary>
        /// Forwards every argument unchanged and in the same order to the full AuditUpdateEventArgs
        /// constructor, so handlers see exactly what the caller passed, nulls included.
        /// </summary>
        public void UpdateAuditSettings(AuditUpdateType auditStatusType, Boolean isMessageNeeded, string chkSearch, string chkCopy, string chkDelete, string chkPermission, string chkEditContent, string chkEdit, string chkView, string chkCheckIn, string auditLogTrim, string auditLogRetention, string auditLogLocation)
        {
            if (_auditUpdater != null)
                _auditUpdater(this, new AuditUpdateEventArgs(auditStatusType, isMessageNeeded, chkSearch, chkCopy, chkDelete, chkPermission, chkEditContent, chkEdit, chkView, chkCheckIn,auditLogTrim,auditLogRetention,auditLogLocation));
        }
        /// <summary>
        /// The single-argument event arguments force IsMessageNeeded to true and leave every string
        /// property null.
        /// </summary>
        public void UpdateAuditSettings(AuditUpdateType auditStatusType)
        {
            if (_auditUpdater != null)
                _auditUpdater(this, new AuditUpdateEventArgs(auditStatusType));
        }
    }

    /// <summary>
    /// Carries no data; all three chart events share it, so handlers can only learn which event
    /// fired from the subscription itself.
    /// </summary>
    public class LineChartUpdateEventArgs : EventArgs
    {
    }

    /// <summary>
    /// Read-only after construction: every property is a getter over a private field.
    /// </summary>
    public class AuditUpdateEventArgs : EventArgs
    {
        /// <summary>
        /// These remain null unless the full constructor is used.
        /// </summary>
        private string _chkSearch, _chkCopy, _chkDelete, _chkPermission, _chkEditContent, _chkEdit, _chkView, _chkCheckIn, _auditLogTrim, _auditLogRetention, _auditLogLocation;
        private AuditUpdateType _auditStatusType;
        /// <summary>
        /// Stays false only when the parameterless constructor is used.
        /// </summary>
        private bool _isMessageNeeded = false;
        /// <summary>
        /// Leaves the status type at its default value and IsMessageNeeded false.
        /// </summary>
        public AuditUpdateEventArgs()
        {

        }
        public AuditUpdateEventArgs(AuditUpdateType auditUpdateType)
        {
            _auditStatusType = auditUpdateType;
            // This overload always requests a message, unlike the full constructor, where the
            // caller decides.
            _isMessageNeeded = true;
        }
        public AuditUpdateEventArgs(AuditUpdateType auditUpdateType, Boolean isMessageNeeded, string chkSearch, string chkCopy, string chkDelete, string chkPermission, string chkEditContent, string chkEdit, string chkView, string chkCheckIn,string auditLogTrim,string auditLogRetention,string auditLogLocation)
        {
            _auditStatusType = auditUpdateType;
            _isMessageNeeded = isMessageNeeded;
            _chkSearch = chkSearch;
            _chkCopy = chkCopy;
            _chkDelete = chkDelete;
            _chkPermission = chkPermission;
            _chkEditContent = chkEditContent;
            _chkEdit = chkEdit;
            _chkView = chkView;
            _chkCheckIn = chkCheckIn;
            _auditLogTrim = auditLogTrim;
            _auditLogRetention = auditLogRetention;
            _auditLogLocation = auditLogLocation;
        }
        /// <summary>
        /// True from the single-argument constructor, the caller's value from the full one, false
        /// from the parameterless one.
        /// </summary>
        public Boolean IsMessageNeeded
        {
            get { return _isMessageNeeded; }
        }
        public AuditUpdateType AuditStatusType
        {
            get { return _auditStatusType; }
        }
        /// <summary>
        /// Returned as given, with no parsing or validation; null when built by a shorter
        /// constructor.
        /// </summary>
        public string CheckSearch
        {
            get { return _chkSearch; }
        }
        public string CheckCopy
        {
            get { return _chkCopy; }
        }
        public string CheckDelete
        {
            get { return _chkDelete; }
        }
        public string CheckPermission
        {
            get { return _chkPermission; }
        }
        public string CheckEditContent
        {
            get { return _chkEditContent; }
        }
        public string CheckEdit
        {
            get { return _chkEdit; }
        }
        public string CheckView
        {
            get { return _chkView; }
        }
        public string CheckCheckIn
        {
            get { return _chkCheckIn; }
        }
        /// <summary>
        /// Like the check properties, the three log values are raw strings passed through
        /// untouched.
        /// </summary>
        public string AuditLogTrim
        {
            get { return _auditLogTrim; }
        }
        public string AuditLogRetention
        {
            get { return _auditLogRetention; }
        }
        public string AuditLogLocation
        {
            get { return _auditLogLocation; }
        }
    }
}
