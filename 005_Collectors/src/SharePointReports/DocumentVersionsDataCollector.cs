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
			try
			{
				SPSite spSite = new SPSite(this.m_Manager.ListUrl);
				SPWeb web = spSite.OpenWeb();
				SPList list = null;
				foreach (SPList list2 in web.Lists)
				{
					string listUrl = this.m_Manager.ListUrl.TrimEnd(new char[]
					{
						'/'
					});
					string text = list2.RootFolder.ParentWeb.Url + list2.RootFolder.ServerRelativeUrl;
					if (listUrl == text)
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
						foreach (object objFile in rclFolder.Files)
						{
							SPFile objSPFile = (SPFile)objFile;
							this.XmlWriter.WriteStartElement("ListItemDetail");
							XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemUrl", objSPFile.Url);
							XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemName", objSPFile.Name);
							XmlElementWriter.WriteElement<int>(this.XmlWriter, "ListItemVersionCount", objSPFile.Versions.Count + 1);
							SPListItem objItem = objSPFile.Item;
							foreach (object objItemVersion2 in objItem.Versions)
							{
								string _VersionSize = (double.Parse(string.Format(Math.Round(Convert.ToDouble(objSPFile.TotalLength) / 1048576.0, 3).ToString(), "#.000"))).ToString();
								this.XmlWriter.WriteStartElement("VersionDetail");
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionID", string.Concat(new object[]
								{
									objSPFile.MajorVersion,
									".",
									objSPFile.MinorVersion
								}));
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionSize", _VersionSize);
								XmlElementWriter.WriteElement<string>(this.XmlWriter, "VersionAuthor", objSPFile.Author.LoginName);
								XmlElementWriter.WriteElement<DateTime>(this.XmlWriter, "CreatedOn", objSPFile.TimeCreated);
								XmlElementWriter.WriteElement<DateTime>(this.XmlWriter, "VersionLastModified", objSPFile.TimeLastModified);
								this.XmlWriter.WriteEndElement();
							}
							this.XmlWriter.WriteEndElement();
						}
					}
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
				this.XmlWriter.Flush();
				this.XmlWriter.Close();
				this.message.MessageStream.Position = 0L;
			}
			return true;
		}
		#endregion
	}
}
