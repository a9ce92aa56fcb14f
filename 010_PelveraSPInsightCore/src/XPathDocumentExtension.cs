using System;
using System.Xml.XPath;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Extension helpers for reading values from XPath navigators over the XML settings files.
    /// </summary>
    public static class XPathDocumentExtension
    {
        public delegate void XPathNavigatorCallback(XPathNavigator navigator);

        /// <summary>
        /// Returns the value of the node selected by the given expression, or an empty string when none is found.
        /// </summary>
        /// <param name="navigator">Navigator to select from.</param>
        /// <param name="elementName">XPath expression of the node.</param>
        /// <returns></returns>
        public static string GetValue(this XPathNavigator navigator, string elementName)
        {
            // When SelectSingleNode finds no node it returns null, and reading Value on null
            // throws. The catch logs the error and the method returns the empty default.
            string defaultValue = string.Empty;
            try
            {
                string temp = navigator.SelectSingleNode(elementName).Value;
                if (temp != null)
                {
                    defaultValue = temp.ToString();
                }
            }
            catch (Exception ex)
            {
                // The inner exception message is logged in preference to the outer one when there
                // is an inner exception.
                ActiveErrorLogWriter.WriteToLog("XPathDocumentExtension", "GetValue", new object[] { elementName, ex.InnerException != null ? ex.InnerException.Message : ex.Message });
            }
            return defaultValue;
        }
    }
}
