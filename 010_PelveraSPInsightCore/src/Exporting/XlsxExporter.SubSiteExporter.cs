/*
 * Collects every descendant of one web from a flat web collection into the webs list by matching
 * parent IDs and recursing into each match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : System.IDisposable
    {
        private partial class SubSiteExporter
        {
            private XlsxExporter exporter;
            /// <summary>
            /// Results accumulate across calls, and nothing here clears this list.
            /// </summary>
            public List<Web> webs = new List<Web>();

            public SubSiteExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            public void WebsList(List<Web> collection, string Id)
            {
                List<Web> tempwebslist = collection.Where(m => m.ParentWebId == Id).AsEnumerable().ToList();
                // Direct children are added before recursing, so each sibling group lands ahead of
                // its descendants.
                webs.AddRange(tempwebslist);
                foreach (Web web in tempwebslist)
                {
                    WebsList(collection, web.ID);
                }
            }
        }
    }
}
