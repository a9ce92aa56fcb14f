/*
 * Turns one list-template record into an eleven-column report row. Every column is a string copied
 * directly from the source, with captions from DisplayName attributes. A null record leaves all
 * columns null. Any exception raised while copying is caught and ignored, keeping the columns
 * filled up to that point.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportListTemplatesView
    {
        public ReportListTemplatesView(DataModels.ConfigurationReports.ReportListTemplates listTemplate)
        {
            try
            {
                if (listTemplate != null)
                {
                    this.Web_URL = listTemplate.Web_URL;
                    this.Web_Title = listTemplate.Web_Title;
                    this.List_Template = listTemplate.List_Template;
                    this.Internal_Name = listTemplate.Internal_Name;
                    this.Description = listTemplate.Description;
                    this.Document_Template = listTemplate.Document_Template;
                    this.Type = listTemplate.Type;
                    this.Base_Type = listTemplate.Base_Type;
                    this.Category_Type = listTemplate.Category_Type;
                    this.On_Quick_Launch = listTemplate.On_Quick_Launch;
                    // Is_Custom_Template is copied as the string the source holds. No check is
                    // made here against Type, Base_Type or Category_Type.
                    this.Is_Custom_Template = listTemplate.Is_Custom_Template;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("List Template")]
        public string List_Template { get; set; }

        [DisplayName("Internal Name")]
        public string Internal_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Document Template")]
        public string Document_Template { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Base Type")]
        public string Base_Type { get; set; }

        [DisplayName("Category Type")]
        public string Category_Type { get; set; }

        [DisplayName("On Quick Launch")]
        public string On_Quick_Launch { get; set; }

        [DisplayName("Is Custom Template")]
        public string Is_Custom_Template { get; set; }
    }
}
