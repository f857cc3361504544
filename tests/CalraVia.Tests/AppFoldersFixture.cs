using System;
using System.IO;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// Points AppFolderManager at a brand of its own, so the tests stay off the real user
    /// folders, and removes that brand's folders afterwards.
    /// </summary>
    public class AppFoldersFixture : IDisposable
    {
        public static readonly string Brand = "CalraViaTests-" + Guid.NewGuid().ToString("N");

        public AppFoldersFixture()
        {
            AppFolderManager.Brand = Brand;
            AppFolderManager.SwFriendlyNameWithVersion = "Tests 1.0";
        }

        public void Dispose()
        {
            foreach (Environment.SpecialFolder root in new[] { Environment.SpecialFolder.Personal, Environment.SpecialFolder.CommonApplicationData })
            {
                string folder = Path.Combine(Environment.GetFolderPath(root), Brand);
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
            }
        }
    }

    [CollectionDefinition("AppFolders")]
    public class AppFoldersCollection : ICollectionFixture<AppFoldersFixture>
    {
    }
}
