namespace Pelvera.SPInsight.Core
{
	using System;

	/// <summary>
	/// The node's address relative to its server, without the leading and trailing '/'
	/// ("sites/hr" for "http://server/sites/hr/"). Taken from Url.
	/// </summary>
	public partial class SPTreeNodeInformation
	{
		public string RelativeUrl
		{
			get
			{
				if (Url == null)
					return null;
				Uri uri;
				string path = Uri.TryCreate(Url, UriKind.Absolute, out uri) ? uri.AbsolutePath : Url;
				return path.Trim('/');
			}
		}
	}
}
