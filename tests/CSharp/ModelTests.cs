/*
 * Checks that a User's value hash, cached for one property or for a list of properties, is
 * recomputed after that property changes.
 */
using System.Collections.Generic;
using Xunit;

namespace Finanzmanager.Tests
{
    /// <summary>
    /// Finanzmanager.Model's value hashes, which the purpose auto-completion compares (Common.IsInAutoCompleteList).
    /// </summary>
    public class ModelTests
    {
        [Fact]
        public void ValueHashesFollowAChangedPropertyInEveryCachedKey()
        {
            var lNames = new List<string> { "Name", "ID" };
            var lUser = new Model.User { Name = "Anna" };
            // Computing both hashes first fills the cache. After the rename, each must equal the
            // hash of a fresh user with the new name.
            lUser.GetCustomHashCode("Name");
            lUser.GetCustomHashCode(lNames);

            lUser.Name = "Ben";

            var lFresh = new Model.User { Name = "Ben" };
            Assert.Equal(lFresh.GetCustomHashCode("Name"), lUser.GetCustomHashCode("Name"));
            Assert.Equal(lFresh.GetCustomHashCode(lNames), lUser.GetCustomHashCode(lNames));
        }
    }
}
