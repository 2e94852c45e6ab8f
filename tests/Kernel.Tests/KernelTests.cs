/*
 * Tests the kernel's entry-password check and the repository manager's persistence. The second
 * test points the SharedData registry value at a temp folder, adds two repositories, saves them to
 * XML under BXDATA, and reads them back through a new core. It then damages the file to show that
 * loading throws and that Save from a manager still in memory rewrites it. Writing under
 * LocalMachine needs administrator rights.
 */
using System;
using System.IO;
using Microsoft.Win32;
using VALNEREX;
using Xunit;

namespace Kernel.Tests
{
    public class KernelTests
    {
        // The kernel password as the product's own callers pass it.
        const string KernelPassword = "*#_(81=~~";

        [Fact]
        public void WrongPasswordIsRefused()
        {
            BICore core = new BICore();
            core.EntryPassword = "guess";
            // The wrong password is rejected at the Product call, not when EntryPassword is set.
            Exception ex = Assert.Throws<Exception>(() => core.Product(BICore.ProductTypes.RaltazaIntelligence));
            Assert.Contains("Unauthorised", ex.Message);
        }

        [Fact]
        public void RepositoriesAreAddedSavedAndReadBack()
        {
            string shared = Path.Combine(Path.GetTempPath(), "bx" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(shared, "BXDATA"));
            // CreateSubKey opens the key, or creates it if missing.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\RALTAZA International, Inc.\RALTAZA\Configuration"))
            {
                key.SetValue("SharedData", shared);
            }

            BICore core = new BICore();
            core.EntryPassword = KernelPassword;
            BIProduct product = core.Product(BICore.ProductTypes.RaltazaIntelligence);
            // A second request for the same product type returns the same instance.
            Assert.Same(product, core.Product(BICore.ProductTypes.RaltazaIntelligence));

            RepositoryManager manager = product.RepositoryManager;
            // With no file in the fresh folder, Repositories is null rather than an empty array.
            Assert.Null(manager.Repositories);
            Repository first = manager.GetNewRepository();
            Repository second = manager.GetNewRepository();
            first.Type = Repository.RepositoryType.ACCESS;
            second.Type = Repository.RepositoryType.SQL;
            second.TemplatesPath = "templates";
            manager.AddRepository(first);
            manager.AddRepository(second);
            Assert.Equal(2, manager.RepositoriesCollection.Count);
            // Index 2 gives the second repository added, so this collection counts from 1.
            Assert.Same(second, manager.RepositoriesCollection[2]);
            manager.Save();

            Assert.True(File.Exists(Path.Combine(shared, "BXDATA", "BXRepositories.xml")));
            BICore another = new BICore();
            another.EntryPassword = KernelPassword;
            RepositoryManager reloaded = another.Product(BICore.ProductTypes.RaltazaIntelligence).RepositoryManager;
            Assert.Equal(2, reloaded.Repositories.Length);
            Assert.Equal(2, reloaded.RepositoriesCollection.Count);
            // Repositories is a zero-based array, so index 1 is the SQL repository.
            Assert.Equal("templates", reloaded.Repositories[1].TemplatesPath);
            Assert.Equal(Repository.RepositoryType.SQL, reloaded.Repositories[1].Type);

            // A damaged file fails to load, and the managers made after it still read the file.
            File.WriteAllText(Path.Combine(shared, "BXDATA", "BXRepositories.xml"), "<broken");
            BICore damaged = new BICore();
            damaged.EntryPassword = KernelPassword;
            // Reading RepositoryManager loads the file, and the damaged XML makes it throw; the
            // exact exception type is not checked.
            Assert.ThrowsAny<Exception>(() => damaged.Product(BICore.ProductTypes.RaltazaIntelligence).RepositoryManager);
            // The first manager still holds both repositories in memory, and its Save rewrites the
            // file.
            manager.Save();
            BICore repaired = new BICore();
            repaired.EntryPassword = KernelPassword;
            Assert.Equal(2, repaired.Product(BICore.ProductTypes.RaltazaIntelligence).RepositoryManager.Repositories.Length);
        }
    }
}
