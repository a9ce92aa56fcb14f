/*
 * Two values, SameAgent (0) and DifferentAgent (1), numbered implicitly in declared order.
 */
namespace Pelvera.SPInsight.Compare
{
    public enum AgentType
    {
        SameAgent,
        DifferentAgent
    }

    
}
