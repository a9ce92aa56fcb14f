using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.IO;
using System.Xml;
using System.Runtime.InteropServices;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;

namespace AgentCore
{
    /// <summary>
    /// This Class used to Create response message to Master 
    /// </summary>
    internal class AgentMessageWriter
    {
        /// <summary>
        /// Stays null until Open succeeds, so every write method depends on Open being called
        /// first.
        /// </summary>
        private XmlWriter _messageWriter;
        private AgentStreams _fileUtility;
        private XmlWriterSettings settings = new XmlWriterSettings();
        /// <summary>
        /// Constructor to initalize the agent streams
        /// </summary>
        /// <param name="fileUtility">Used to set the XML Element information</param>
        internal AgentMessageWriter(AgentStreams fileUtility)
        {
            _fileUtility = fileUtility;
        }
        /// <summary>
        /// This method used to open the XmlWriter to Write the intial element to create xml stream
        /// </summary>
        public void Open()
        {
            try
            {
                // The memory stream stays open after the writer closes so that Finish can rewind
                // and read it back.
                settings.CloseOutput = false;
                settings.Encoding = Encoding.UTF8;
                _messageWriter = XmlWriter.Create(_fileUtility.MessageStream, settings);
            }
            catch (Exception ex)
            {
                // A failure is only logged, which leaves the writer null and makes later writes
                // throw.
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "Open", ex.Message);
            }
        }
        /// <summary>
        /// This method used to Flush and Close the XML Stream
        /// </summary>
        internal void Finish()
        {
            try
            {
                // Flushing and closing first makes sure every buffered element is in the stream
                // before it is read.
                _messageWriter.Flush();
                _messageWriter.Close();
                // Rewinding leaves the stream at position zero for whoever reads the message next;
                // the buffer read here is not kept.
                _fileUtility.MessageStream.Position = 0;
                byte[] read = new byte[_fileUtility.MessageStream.Length];
                _fileUtility.MessageStream.Read(read, 0, read.Length);
        
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "Close", ex.Message);
 
            }
        }
        /// <summary>
        /// This method used to write the start element name
        /// </summary>
        /// <param name="name">represent the Element name</param>
        internal void StartElement(string name)
        {
            _messageWriter.WriteStartElement(name);
        }
        /// <summary>
        /// This method used to end the element
        /// </summary>
        internal void EndElement()
        {
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given string to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the string value</param>
        public void WriteString(string name, string value, [Optional]Dictionary<string,string> attributes)
        {
            // Each Write method opens the element before its try and closes it after, so even when
            // the value fails the element stays balanced and the error is only logged.
            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                // A null value produces an empty element.
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteString", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given int to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the int value</param>
        public void WriteInteger(string name, int value,[Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteInteger", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given long value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the long value</param>
        public void WriteLong(string name, long value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteLong", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given double value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the double value</param>
        public void WriteDouble(string name, double value, [Optional]Dictionary<string, string> attributes)
        {

            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key].ToString());
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteDouble", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given decimal value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the decimal value</param>
        public void WriteDecimal(string name, decimal value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // Decimals always carry DecimalPlace 2 and Roundoff false ahead of any caller
                // attributes; a caller key with the same name makes the writer throw and the value
                // is lost.
                _messageWriter.WriteAttributeString("DecimalPlace",System.Convert.ToInt16(2).ToString());
                _messageWriter.WriteAttributeString("Roundoff", "false");
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key].ToString());
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteDecimal", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given float value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the float value</param>
        public void WriteFloat(string name, float value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // Floats carry DecimalPlace 3, unlike the 2 used for decimals.
                _messageWriter.WriteAttributeString("DecimalPlace", System.Convert.ToInt16(3).ToString());
                _messageWriter.WriteAttributeString("Roundoff", "false");
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key].ToString());
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteFloat", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given unsignedInt value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the unsignedInt value</param>
        public void WriteUnsignedInt(string name, uint value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteUnsignedInt", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given Boolean value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the Boolean value</param>
        public void WriteBoolean(string name, bool value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteBoolean", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given DateTime value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the DateTime value</param>
        public void WriteDateTime(string name, DateTime value, [Optional]SPWeb web, [Optional]Dictionary<string, string> attributes)
        {
            // This flag is only set when the value fails to parse back under the site's culture,
            // so BasedOnSite is "True" in that case only.
            bool isDiffFromSite = false;
            _messageWriter.WriteStartElement(name);
            try
            {
                if (web != null)
                {
                    // The date is printed and read back with the site's locale, treated as UTC;
                    // if the parse fails the original value is kept.
                    CultureInfo culture = new CultureInfo(web.Locale.LCID, false);
                    DateTime parsed;
                    if (!DateTime.TryParse(value.ToString(culture), culture,
                            System.Globalization.DateTimeStyles.AdjustToUniversal |
                            System.Globalization.DateTimeStyles.AssumeUniversal, out parsed))
                        isDiffFromSite = true;
                    else
                        value = parsed;
                }
                // This attribute has to come before the value, because attributes cannot follow
                // element content.
                _messageWriter.WriteAttributeString("BasedOnSite", isDiffFromSite.ToString());
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteDateTime", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Writes the SPWebUser to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the web user value</param>
        public void WriteSPUser(string name, SPUser value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // The attributes must be written before the nested UserName and Roles elements,
                // since content closes the start tag.
                _messageWriter.WriteAttributeString("Email", value.Email);
                _messageWriter.WriteAttributeString("Id", value.ID.ToString());
                _messageWriter.WriteAttributeString("IsDomainGroup", value.IsDomainGroup.ToString());
                _messageWriter.WriteAttributeString("SiteAdmin", value.IsSiteAdmin.ToString());
                _messageWriter.WriteAttributeString("SiteAuditor", value.IsSiteAuditor.ToString());
                _messageWriter.WriteAttributeString("LoginName", value.LoginName.ToString());
                _messageWriter.WriteAttributeString("SId", value.Sid.ToString());
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                // These nested calls log their own errors, so a role failure does not drop the
                // user element.
                WriteString("UserName", value.Name);
                WriteSPRoleCollection("Roles", value.Roles);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteSPUser", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given RoleCollection value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the SPRoleCollection value</param>
        public void WriteSPRoleCollection(string name, SPRoleCollection value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // A null or empty collection yields an empty Roles element.
                if (value != null && value.Count > 0)
                {
                    foreach (SPRole role in value)
                    {
                        WriteSPRole("Role", role);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteSPRoleCollection", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given Role value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the SPRole value</param>
        public void WriteSPRole(string name, SPRole value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // A null role still writes an empty Role element with no Id.
                if (value != null)
                {
                    _messageWriter.WriteAttributeString("Id", value.ID.ToString());
                    if (attributes != null)
                    {
                        foreach (string key in attributes.Keys)
                        {
                            _messageWriter.WriteAttributeString(key, attributes[key]);
                        }
                    }
                    _messageWriter.WriteValue(value.Name);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteSPRole", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given spGroup value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the SPGroup value</param>
        public void WriteSPGroup(string name, SPGroup value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                _messageWriter.WriteAttributeString("Id", value.ID.ToString());
                _messageWriter.WriteAttributeString("Description", value.Description.ToString());
                _messageWriter.WriteAttributeString("LoginName", value.LoginName.ToString());
                // This writes Owner as text, not as the owner's ID, which differs from the numeric
                // Owner field in GroupCollector.
                _messageWriter.WriteAttributeString("Owner", value.Owner.ToString());
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                _messageWriter.WriteValue(value.Name);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteSPGroup", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
        /// <summary>
        /// Write the given spGroupCollection value to XmlWriter
        /// </summary>
        /// <param name="name">represent the element name</param>
        /// <param name="value">repesent the SPGroupCollection value</param>
        public void WriteSPGroupCollection(string name, SPGroupCollection value, [Optional]Dictionary<string, string> attributes)
        {
            _messageWriter.WriteStartElement(name);
            try
            {
                // Attributes come before the child groups, since content closes the start tag.
                if (attributes != null)
                {
                    foreach (string key in attributes.Keys)
                    {
                        _messageWriter.WriteAttributeString(key, attributes[key]);
                    }
                }
                if (value != null && value.Count > 0)
                {
                    foreach (SPGroup group in value)
                    {
                        WriteSPGroup("Group", group);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.DebugLogger().LogMessageEvent("AgentMessageWriter", "WriteSPGroupCollection", ex.Message);
            }
            _messageWriter.WriteEndElement();
        }
    }
}
