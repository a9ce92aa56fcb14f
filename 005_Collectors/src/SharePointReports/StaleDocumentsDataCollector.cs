/*
 * Lists every item of one list named by ListUrl, using the same URL match as the document versions
 * report. Each item is written as a ListItemDetail with its URL, name, content type, size in MB,
 * author, editor and modified value, all under a "Stale Documents" element. Errors are logged, the
 * writer is always closed and rewound, the site and web are disposed, and the method returns true.
 */
using System;
using Microsoft.SharePoint;
using Infrastructure;

namespace SharePointReports
{
	internal partial class StaleDocumentsDataCollector : Collectors.DataCollectorBase
	{
		#region Constructors
		internal StaleDocumentsDataCollector(CollectorSettings manager) : base("StaleDocuments", manager)
		{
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
					// The web URL's scheme, host and port plus the root folder path form the
					// list's absolute URL. This is compared case-insensitively with ListUrl after
					// its trailing slashes are removed.
					string text = new Uri(web.Url).GetLeftPart(UriPartial.Authority) + list2.RootFolder.ServerRelativeUrl;
					if (string.Equals(listUrl, text, StringComparison.OrdinalIgnoreCase))
					{
						list = list2;
						break;
					}
				}
				this.XmlWriter.WriteStartElement("Data");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "Scope", "Stale Documents");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ReportName", this.m_Manager.ReportName);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "WebUrl", web.Url);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "WebTitle", web.Title);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListUrl", list.RootFolder.ServerRelativeUrl);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListTitle", list.Title);
				this.XmlWriter.WriteStartElement("ListItemDetails");
				// A failure on any one item ends the loop. The exception is logged, and the items
				// written so far stay in the output.
				foreach (SPListItem item in list.Items)
				{
					this.XmlWriter.WriteStartElement("ListItemDetail");
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemUrl", item.Url);
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemName", item.Name);
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemContentType", item.ContentType.Name);
					// Items without a file get an empty size. Otherwise the size is TotalLength
					// converted to MB with three decimals, so 1048576 bytes gives "1".
					string _ListItemSize = item.File == null ? string.Empty : (double.Parse(string.Format(Math.Round(Convert.ToDouble(item.File.TotalLength) / 1048576.0, 3).ToString(), "#.000"))).ToString();
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemSize", _ListItemSize);
					// ToString throws if the field value is null. That exception is caught and
					// logged like any other and ends the collection.
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemAuthor", item["Author"].ToString());
					XmlElementWriter.WriteElement<string>(this.XmlWriter, "ListItemEditor", item["Editor"].ToString());
					// The modified value is written as the raw field object, not converted to a
					// DateTime.
					XmlElementWriter.WriteElement<object>(this.XmlWriter, "ListItemLastModified", item["Modified"]);
					this.XmlWriter.WriteEndElement();
				}
				this.XmlWriter.WriteEndElement();
				this.XmlWriter.WriteEndElement();
			}
			catch (Exception ex)
			{
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("StaleDocumentsDataCollector", "OnCollect", new string[]
				{
					ex.Message
				});
			}
			finally
			{
				// This runs on every path, so the output is closed and rewound and the site and
				// web are released even when the list lookup or the item loop fails.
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
