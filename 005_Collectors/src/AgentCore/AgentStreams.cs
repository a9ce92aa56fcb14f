using System.IO;
using Microsoft.SharePoint;
using System.Xml.Schema;

namespace AgentCore
{
    /// <summary>
    /// This Class used to store the both Message stream and Process Status Stream
    /// </summary>
    internal class AgentStreams
    {
        /// <summary>
        /// The message stream receives the XML written for the master.
        /// </summary>
        private MemoryStream _messageStream;
        private MemoryStream _statusLogStream;

        /// <summary>
        /// Both streams start empty and are replaced only through the setters.
        /// </summary>
        internal AgentStreams()
        {
            _messageStream = new MemoryStream();
            _statusLogStream = new MemoryStream();
        }
        /// <summary>
        /// This property has Agents message
        /// </summary>
        internal MemoryStream MessageStream
        {
            get { return _messageStream; }
            set { _messageStream = value; }
        }
        /// <summary>
        /// This property has agent ProcessStatusStream
        /// </summary>
        internal MemoryStream ProcessStatusStream
        {
            get { return _statusLogStream; }
            set { _statusLogStream = value; }
        }
    }
}
