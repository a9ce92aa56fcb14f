/*
 * Supplies product identity and folder locations derived from the Windows Forms application's
 * product name and version. The product and log folders sit under the shared Common Documents
 * folder, with the log folder as a Log subfolder of the product folder; each value is computed
 * once, when an instance is created.
 */
using System;
using System.ServiceModel;
using System.Windows.Forms;
using System.Configuration.Install;
using Microsoft.SharePoint.Administration;
using System.IO;
using BririVan.Models;

namespace BririVan.Core
{
	public sealed class ProductDetails
	{
		public string ShortName
		{
			get
			{
				return System.Windows.Forms.Application.ProductName;
			}
		}

		public string Path
		{
			get
			{
				return this.productFolder;
			}
		}

		public string LogFilePath
		{
			get
			{
				return this.logFolder;
			}
		}

		public string Version
		{
			get
			{
				return this.version;
			}
		}

		private string logFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), System.Windows.Forms.Application.ProductName, "Log");

		private string productFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), System.Windows.Forms.Application.ProductName);

		private string version = System.Windows.Forms.Application.ProductVersion;

		public ProductDetails()
		{
		}
	}
}
