/*
 * Adds a generic helper that wraps a value in a named element: a WriteCallback writes nested
 * content itself, a Guid or any other value becomes text, and null leaves the element empty.
 */
using System;
using System.Xml;
using Microsoft.SharePoint;
using BririVan.Communication;
using BririVan.Core;
using System.DirectoryServices;

namespace AgentCore
{
    internal static class XmlWriterExtensions
    {
        public delegate void WriteCallback(XmlWriter writer);

        public static void WriteElement<T>(this XmlWriter writer, string name, T value)
        {
            try
            {
                writer.WriteStartElement(name);
                if (value != null)
                {
                    if (value is WriteCallback)
                        ((WriteCallback)(object)value)(writer);
                    else if (value is Guid)
                        writer.WriteValue(value.ToString());
                    else
                        writer.WriteValue(Convert.ToString(value));
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("XmlWriterExtension", "WriteElement", name, ex.Message);
            }
            finally
            {
                // Runs in finally, so the element is closed even after a write failure has been
                // logged.
                writer.WriteEndElement();
            }
        }
    }
}
