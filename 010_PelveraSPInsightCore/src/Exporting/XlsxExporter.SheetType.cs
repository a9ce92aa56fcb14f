/*
 * Declares a two-value sheet choice nested in the exporter class, numbered from 1, so the enum's
 * default zero matches neither member.
 */
using System;
using System.Runtime.CompilerServices;
using System.IO.Packaging;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;


namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        public enum SheetType
        {
            SameSheet = 1,
            DifferentSheet = 2
        }

    }
}
