/*
 * Declares a stage contract with enter, execute-on-XPath-document and exit hooks.
 */
using System.Xml.XPath;
using System.Data.SqlClient;


namespace Workflow2
{
	internal interface IStage
	{
		void OnEnter();
		void OnExecute(XPathDocument document);
		void OnExit();
	}
}
