using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    // The site-group and web-application compares: the properties in which two captures differ.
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

        [Fact]
        public void AChangedInheritDataRetrievalSettingOfAWebApplicationIsNamed()
        {
            WebApplicationViewModel source = new WebApplicationViewModel(new WebApplication { InheritDataRetrievalSettings = "True" });
            WebApplicationViewModel target = new WebApplicationViewModel(new WebApplication { InheritDataRetrievalSettings = "False" });

            Assert.Equal(new List<string> { "Inherit data retrieval settings" }, source.GetDifference(target));
        }
    }
}
