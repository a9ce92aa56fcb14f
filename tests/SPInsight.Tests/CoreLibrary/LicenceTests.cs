using Pelvera.SPInsight.Common;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    [Collection("Core library data folder")]
    public class LicenceTests
    {
        [Fact]
        public void EvaluationCheckRefusesWithoutALicence()
        {
            Assert.False(EvalChecker.CheckEval(false, false, null));
            Assert.True(Pelvera.SPInsight.Core.Common.Product.IsEvalPeriodExpired);
        }
    }
}
