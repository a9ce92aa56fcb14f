
/*
 * Handler contract of three steps: enter, execute against an XPath document, and exit.
 */
namespace Pelvera.SPInsight.Core.JobHandlers
{
	internal interface IJobHandler
	{
		void OnEnter();
		void OnExecute(System.Xml.XPath.XPathDocument document);
		void OnExit();
	}
}
