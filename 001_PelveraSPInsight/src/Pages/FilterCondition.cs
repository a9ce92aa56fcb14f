/*
 * One filter option: its display text and whether it is selected.
 */
using System;

namespace Pelvera.SPInsight.Pages
{
    public class FilterCondition
    {
        public String Name { get; set; }
        public bool IsSelected { get; set; }
    }
}
