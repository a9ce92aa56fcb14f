/*
 * Ten private methods of the nested class BEANTZ pass a status text unchanged to the Message
 * method of the owning XlsxExporter's indicator. They share no state and change nothing, and the
 * stage number lives only in each method's name, so the shown text depends wholly on the caller.
 */
using System;
using System.Linq.Expressions;
using System.Web;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Color = System.Drawing.Color;
using Location = DocumentFormat.OpenXml.Spreadsheet.Location;
using DocumentFormat.OpenXml.Drawing.Spreadsheet;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Drawing;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class BEANTZ
        {
            /// <summary>
            /// The call reads Exporter and then indicator, so a null in either throws
            /// NullReferenceException before any message appears.
            /// </summary>
            private void ReportStageOne(string statusText)
            {
                // statusText is not checked or trimmed; a null or empty value goes straight to
                // Message.
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageTwo(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageThree(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageFour(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageFive(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageSix(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageSeven(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageEight(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageNine(string statusText)
            {
                this.Exporter.indicator.Message(statusText);
            }

            private void ReportStageTen(string statusText)
            {
                // Nothing here records or checks earlier stages, so callers may report stages in
                // any order, repeat them or skip them.
                this.Exporter.indicator.Message(statusText);
            }

        }
    }
}
