// Stands in for members of the maker's Pelvera.SharePoint.Remoting library that the core library
// (Pelvera.DockitSPMgr.Core) calls and the stand-in's own files do not hold.
using System;

namespace Pelvera.SharePoint.Remoting
{
    public partial class SPRemoteCollection<T>
    {
        /// <summary>A list of the web by its ID (web.Lists[listId]).</summary>
        public T this[Guid id]
        {
            get
            {
                foreach (T item in this)
                {
                    SPList list = item as SPList;
                    if (list != null && list.ID == id)
                    {
                        return item;
                    }
                }
                throw new ArgumentException("No list has the ID '" + id + "'.", "id");
            }
        }
    }
}
