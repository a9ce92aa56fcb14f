using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    // The site-group compare: the properties in which two captures of a group differ.
    public class GroupDifferenceTests
    {
        [Fact]
        public void ChangedGroupPropertiesAreNamedAndAnUnselectedOneIsNot()
        {
            GroupViewModel source = new GroupViewModel(new Group { Name = "Owners", Owner = "alice", Description = "a" });
            GroupViewModel target = new GroupViewModel(new Group { Name = "Owners", Owner = "bob", Description = "b" });

            GroupViewModel.siteGroupSelectedProperties = null;
            Assert.Equal(new List<string> { "Description", "Owner" }, GroupViewModelExtension.GetDifference(source, target));

            GroupViewModel.siteGroupSelectedProperties = new List<string> { "Owner" };
            try
            {
                Assert.Equal(new List<string> { "Owner" }, source.GetDifference(target));
            }
            finally
            {
                GroupViewModel.siteGroupSelectedProperties = null;
            }
        }
    }
}
