/*
 * Reports the version history of documents in one library named by ListUrl. It opens the site and
 * web from that URL and finds the list whose absolute root-folder URL matches it. It then writes a
 * "Document Versions" element with the web and list details. For each file in the root folder it
 * writes a ListItemDetail containing one VersionDetail per item version. Errors are logged, the
 * writer is always closed and rewound, the site and web are disposed, and the method always
 * returns true.
 */
using System;
using Microsoft.SharePoint;
using Infrastructure;

namespace SharePointReports
{
	internal partial class DocumentVersionsDataCollector : Collectors.DataCollectorBase
	{
		#region Constructor
		internal DocumentVersionsDataCollector(CollectorSettings manager) : base("DocumentVersionsDataCollector", manager)
		{
            m_GlobalAdmin = new f.UrlZoneHelper();
			this.m_Manager = manager;
		}
		#endregion
		#region Instance Methods
		protected override bool OnCollect()
		{
			SPSite spSite = null;
			SPWeb web = null;
			try
			{
				spSite = new SPSite(this.m_Manager.ListUrl);
				web = spSite.OpenWeb();
				SPList list = null;
				foreach (SPList list2 in web.Lists)
				{
					string listUrl = this.m_Manager.ListUrl.TrimEnd(new char[]
					{
						'/'
					});
					string text = new Uri(web.Url).GetLeftPart(UriPartial.Authority) + list2.RootFolder.ServerRelativeUrl;
					if (string.Equals(listUrl, text, StringComparison.OrdinalIgnoreCase))
					{
						list = list2;
						break;
					}
				}
				this.XmlWriter.WriteStartElement("Data");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "Scope", "Document Versions");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ReportName", this.m_Manager.ReportName);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "WebUrl", web.Url);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "WebTitle", web.Title);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListUrl", list.RootFolder.ServerRelativeUrl);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListTitle", list.Title);
				this.XmlWriter.WriteStartElement("ListItemDetails");
				{
					SPFolder rclFolder = list.RootFolder;
					if (rclFolder != null && rclFolder.Exists)
					{
						// Only files directly in the root folder are reported; subfolders are not
						// visited.
						foreach (object objFile in rclFolder.Files)
						{
							SPFile objSPFile = (SPFile)objFile;
							this.XmlWriter.WriteStartElement("ListItemDetail");
							XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemUrl", objSPFile.Url);
							XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemName", objSPFile.Name);
							// One is added for the current version, which the file's version
							// collection does not contain.
							XmlElementWriter.WriteElement<int>(this.XmlWriter, "ListItemVersionCount", objSPFile.Versions.Count + 1);
							SPListItem objItem = objSPFile.Item;
							foreach (object objItemVersion2 in objItem.Versions)
							{
								SPListItemVersion objVersion = (SPListItemVersion)objItemVersion2;
								// For the current version no file version is found by its label,
								// so its size falls back to the file's TotalLength.
								SPFileVersion objFileVersion = objSPFile.Versions.GetVersionFromLabel(objVersion.VersionLabel);
								// Bytes are divided by 1048576 and rounded to three decimals.
								// string.Format receives that number text as its format string,
								// which has no placeholder, so the text is returned unchanged and
								// then parsed and printed. For example, 2621440 bytes gives "2.5".
								string _VersionSize = (double.Parse(string.Format(Math.Round(Convert.ToDouble(objFileVersion != null ? objFileVersion.Size : objSPFile.TotalLength) / 1048576.0, 3).ToString(), "#.000"))).ToString();
								this.XmlWriter.WriteStartElement("VersionDetail");
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionID", objVersion.VersionLabel);
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionSize", _VersionSize);
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionAuthor", objVersion.CreatedBy.User.LoginName);
								XmlElementWriter.WriteElement<DateTime>(this.XmlWriter, "CreatedOn", objVersion.Created);
								XmlElementWriter.WriteElement<DateTime>(this.XmlWriter, "VersionLastModified", objVersion.Created);
								this.XmlWriter.WriteEndElement();
							}
							this.XmlWriter.WriteEndElement();
						}
					}
					// These close ListItemDetails and then Data, the last elements the method
					// writes.
					this.XmlWriter.WriteEndElement();
					this.XmlWriter.WriteEndElement();
				}
			}
			catch (Exception ex)
			{
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("DocumentVersionsDataCollector", "OnCollect", new string[]
				{
					ex.Message
				});
			}
			finally
			{
				// This runs even after an exception, so the writer is closed, the stream rewound
				// and the site and web disposed on every path.
				this.XmlWriter.Flush();
				this.XmlWriter.Close();
				this.message.MessageStream.Position = 0L;
				if (web != null) web.Dispose();
				if (spSite != null) spSite.Dispose();
			}
			return true;
		}
		#endregion
	}
}
