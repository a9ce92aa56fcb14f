
/*
 * Internal class that declares no members.
 */
namespace Pelvera.SPInsight.Core.JobHandlers
{
	internal class HandlerFactory
	{
	}
}
