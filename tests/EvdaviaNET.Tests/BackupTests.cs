/*
 * Runs Repository.Backup and Restore through UR\cabarc.exe and checks that they bring the
 * Templates folder and the folder rows back. It checks that a backup without Templates and a
 * restore from a missing folder both throw. It ends by checking that App.CopyRepository copies the
 * files and reports the target path.
 */
using System.IO;
using System.Linq;
using Evdavia.NET;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class BackupTests : SessionBase
    {
        [Fact]
        public void RepositoryIsBackedUpRestoredAndCopied()
        {
            // The routines take Windows paths (MONO_IOMAP maps them) and run UR\cabarc.exe beside the library.
            Directory.CreateDirectory(Path.Combine(BinPath, "UR"));
            // The overwrite flag keeps a second run from failing on the copy left by the first.
            File.Copy(Path.Combine(BinPath, "cabarc.exe"), Path.Combine(BinPath, "UR", "cabarc.exe"), true);
            TestLicensor.RepositoryPath = RepoPath.Replace('/', '\\');
            string backupDir = RepoPath + "_bak";
            Directory.CreateDirectory(backupDir);
            string backup = Path.Combine(backupDir, "repo.cab").Replace('/', '\\');
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales');");
            Repository repo = Repo;
            int done = 0;
            repo.BackedUp += () => done++;
            repo.Restored += () => done++;
            try
            {
                // The first backup runs before Templates exists, so it must throw with this
                // message.
                Assert.EndsWith("Templates folder does not exist.", Assert.Throws<System.Exception>(() => repo.Backup(backup)).Message);
                Directory.CreateDirectory(Path.Combine(RepoPath, "Templates"));
                File.WriteAllText(Path.Combine(RepoPath, "Templates", "out.xlsx"), "template");

                repo.Backup(backup);
                // The template and the folder rows are removed between backup and restore, so the
                // checks after Restore can only pass if the restore put them back.
                File.Delete(Path.Combine(RepoPath, "Templates", "out.xlsx"));
                Data.ExecTransaction("DELETE FROM folder;");
                repo.Restore(backup);

                // The count is 2 after one successful backup and one successful restore.
                Assert.Equal(2, done);
                Assert.Equal("template", File.ReadAllText(Path.Combine(RepoPath, "Templates", "out.xlsx")));
                // Repo is read again here, so the folder names come from the restored metabase.
                Assert.Equal(new[] { "Sales" }, Names(Repo.Folders));
                // A restore from a missing folder fails before the repository is emptied.
                Assert.Throws<System.Exception>(() => repo.Restore(Path.Combine(RepoPath + "_none", "repo.cab").Replace('/', '\\')));
                Assert.True(File.Exists(Path.Combine(RepoPath, "Templates", "out.xlsx")));

                string copied = null;
                App.RepositoryCopied += (from, to) => copied = to;
                App.CopyRepository(RepoPath, Path.Combine(backupDir, "copy"));
                Assert.Equal(Path.Combine(backupDir, "copy"), copied);
                Assert.True(File.Exists(Path.Combine(backupDir, "copy", "Templates", "out.xlsx")));
            }
            finally
            {
                // Removes the backup folder and the copy made inside it.
                Directory.Delete(backupDir, true);
            }
        }
    }
}
