using Finanzmanager.Model;
using Xunit;

namespace Finanzmanager.Tests
{
    public class ModelTests
    {
        [Fact]
        public void ValidationReportsTheDataAnnotationsOfAProperty()
        {
            var lEntry = new SplitBookingEntry();
            Assert.NotEqual(string.Empty, lEntry["Category"]);

            lEntry.Category = new Category();
            Assert.Equal(string.Empty, lEntry["Category"]);
            Assert.Equal(string.Empty, lEntry["NoSuchProperty"]);
        }
    }
}
