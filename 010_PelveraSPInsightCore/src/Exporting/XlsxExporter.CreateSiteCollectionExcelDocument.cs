/*
 * Gives the nested MtPGr helper the enclosing XlsxExporter's state through a reference passed in
 * at construction.
 */
using System;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class MtPGr
        {
            private XlsxExporter exporter;

            public MtPGr(XlsxExporter exporter)
            {
               this.exporter=exporter;

            }
        }
    }
}
