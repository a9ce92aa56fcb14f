/*
 * Declares the delegate signatures for agent-load, audit-settings-update and line-chart-update
 * events, plus a two-value audit outcome enum.
 */
namespace Pelvera.SPInsight.Core
{
    public delegate void AgentLoadEventHandler(object sender, AgentLoadEventArgs e);

    public delegate void AuditSettingsValueUpdater(object sender, AuditUpdateEventArgs e);

    public enum AuditUpdateType
    {
        Success = 0,
        Failure = 1,
    }

    public delegate void ChartCoreValueUpdater(object sender, LineChartUpdateEventArgs e);
}
