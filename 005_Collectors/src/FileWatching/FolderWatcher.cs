namespace FileWatching
{
    using BririVan.Core;
    using BririVan.Watchdog;
    using System;
    using System.IO;
    using System.Threading;
    using System.Xml;
    using System.Xml.XPath;

    internal class FolderWatcher
    {
        private IFSMessageListener _listener;
        private object[] _state;
        private int _exported;
        public string _path = "";
        private ProductDetails _product = new ProductDetails();
        
        public FolderWatcher(IFSMessageListener listener)
        {
            _listener = listener;
            FileSystemWatcher watcher = new FileSystemWatcher();
            _path = _product.Path;
            
            if (!Directory.Exists(Path.Combine(_path, "Trigger")))
            {
                Directory.CreateDirectory(Path.Combine(_path, "Trigger"));
            }
            if (!Directory.Exists(Path.Combine(_path, "Export")))
            {
                Directory.CreateDirectory(Path.Combine(_path, "Export"));
            }
            if (!Directory.Exists(Path.Combine(_path, "Completed")))
            {
                Directory.CreateDirectory(Path.Combine(_path, "Completed"));
            }
            watcher.Path = Path.Combine(_path, "Trigger");
            watcher.EnableRaisingEvents = true;
            watcher.Created += new FileSystemEventHandler(this.watcher_Created);
        }

        private void watcher_Created(object sender, FileSystemEventArgs e)
        {
            ErrorLogHost.ErrorLogger.GetLogger().WriteError("FSMessageWatcher", "watcher_Created", new string[] { "Task has started" });
            ThreadPool.QueueUserWorkItem(new WaitCallback(this.DoWork), new object[] { e.FullPath });
        }

        private void DoWork(object state)
        {
            // Requests that arrive together share this watcher's state and its listener, so they
            // run one after the other.
            lock (this)
            {
                this._state = state as object[];
                XPathDocument document;
                using (XmlReader reader = XmlReader.Create(this._state[0].ToString(), new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    document = new XPathDocument(reader);
                }
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("FSMessageWatcher", "InvokePushMessage", new string[] { "Task has started" });
                this._listener.ProcessRequest(document);
            }
        }

        internal void ExportAndArchive(Stream data)
        {
             FileStream file_data = File.Create(Path.Combine(_path, "Export", string.Format(Path.GetFileName(_state[0].ToString()) + "{0}_{1}.xml",
                 DateTime.Now.ToString("ddMMyyyyhhmmssfff"), Interlocked.Increment(ref _exported))));
            data.Seek(0L, SeekOrigin.Begin);
            CopyStream(data, file_data);
            file_data.Close();
            ErrorLogHost.ErrorLogger.GetLogger().WriteError("MainForm", "PushMessage", new string[] { "Collected datas are Exported." });
            string file_name = Path.GetFileName(_state[0].ToString());
            if (File.Exists(_state[0].ToString()))
            {
                if (File.Exists(Path.Combine(_path, "Completed", file_name)))
                {
                    File.Delete(Path.Combine(_path, "Completed", file_name));
                }
                File.Move(_state[0].ToString(), Path.Combine(_path, "Completed", file_name));
                
            }
            
        } 


        public bool CopyStream(Stream source, Stream destination)
        {
            try
            {
                byte[] buffer = new byte[0x8000];

                int num;
                while ((num = source.Read(buffer, 0, buffer.Length)) > 0)
                {
                    destination.Write(buffer, 0, num);
                }
                return true;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("AgentListenerService", "Copy", new string[] { exception.Message });
            }
            return false;
        }        
    }
}
