using System.IO;
using Xunit;

namespace Finanzmanager.Tests
{
    public class DatabaseTests
    {
        [Fact]
        public void CreatesDatabaseWithPasswordAndRefusesWrongOne()
        {
            string lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".db3");
            using (var lDatabase = new Finanzmanager.Database.Database())
            {
                Assert.True(lDatabase.CreateDatabase(lPath, "secret"));
                Assert.True(lDatabase.hasDatabasePassword(lPath));
                Assert.True(lDatabase.CheckDBPasswort("secret", lPath));
                Assert.False(lDatabase.CheckDBPasswort("wrong", lPath));
            }
        }
    }
}
