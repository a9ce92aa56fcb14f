using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>The comparison details of the compare jobs, in the order of nodeInfoList.</summary>
        internal List<ComparisonDetails> _compareDetails = new List<ComparisonDetails>();

        /// <summary>The folders and webs shown in the compare tree, per category ("Webs").</summary>
        internal SPTreeViewData SPTreeView = new SPTreeViewData();

        /// <summary>
        /// Reads the webs stored for the job from the Webs table.
        /// </summary>
        internal Task<List<Web>> GetWebs(SPTreeNodeInformation job)
        {
            return Task.Run(() =>
            {
                using (SharePointContext context = new SharePointContext(DBConnectionString.GetConnectionString()))
                {
                    return context.Webs.Where(w => w.JobId == job.JobId).ToList();
                }
            });
        }

        internal class SPTreeViewData
        {
            public Dictionary<string, SPTreeFolder> _nodeData = new Dictionary<string, SPTreeFolder>();
        }

        /// <summary>A folder of the compare tree: the job node it stands for, its sub-folders and webs.</summary>
        internal class SPTreeFolder
        {
            public string ID { get; set; }
            public List<SPTreeFolder> Folders { get; set; } = new List<SPTreeFolder>();
            public List<Web> Webs { get; set; } = new List<Web>();
        }
    }
}
