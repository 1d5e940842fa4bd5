/*
 * Each test works in its own temporary root, created in the constructor and removed with all its
 * contents in Dispose. The tests cover listing files by pattern, archiving into a folder per day
 * (both plain and zipped), purging day folders by age, and expanding timestamp tokens in file
 * names.
 */
using System;
using System.IO;
using System.Linq;
using Brinofen.Common.Exceptions;
using Ionic.Zip;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class FileUtilityTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "fu" + Guid.NewGuid().ToString("N"));

        public FileUtilityTests() { Directory.CreateDirectory(_root); }
        public void Dispose() { Directory.Delete(_root, true); }

        private FileInfo Make(string name)
        {
            var path = Path.Combine(_root, name);
            File.WriteAllText(path, name);
            return new FileInfo(path);
        }

        private static string[] Names(string[] paths) { return paths.Select(Path.GetFileName).OrderBy(n => n).ToArray(); }

        [Fact]
        public void Import_lists_the_data_folder_and_archives_each_file_under_a_dated_folder()
        {
            Make("a.xml"); Make("b.txt");
            // The pattern selects only a.xml, so b.txt stays behind in the root and is checked at
            // the end.
            var files = FileUtility.GetFileList(_root, "*.xml");
            Assert.Equal("a.xml", Assert.Single(files).Name);

            var archive = Path.Combine(_root, "Archive");
            // The file is moved, not copied, into a folder named for today, and its name gains an
            // underscore and a 14-digit stamp.
            Assert.True(FileUtility.ArchiveFile(files[0], archive));
            var day = Assert.Single(Directory.GetDirectories(archive));
            Assert.Equal(DateTime.Now.ToString("yyyyMMdd"), Path.GetFileName(day));
            Assert.Matches(@"^a_\d{14}\.xml$", Path.GetFileName(Assert.Single(Directory.GetFiles(day))));
            Assert.Equal(new[] { "b.txt" }, Names(Directory.GetFiles(_root)));
        }

        [Fact]
        public void GetFileList_throws_for_an_unset_or_missing_folder()
        {
            Assert.Throws<MxFileUtilityException>(() => FileUtility.GetFileList("", "*"));
            var ex = Assert.Throws<MxFileUtilityException>(() => FileUtility.GetFileList(Path.Combine(_root, "none"), "*"));
            // The exception's FileName carries the folder that was asked for, so a caller can
            // report which path is missing.
            Assert.Equal(Path.Combine(_root, "none"), ex.FileName);
        }

        [Fact]
        public void Compressed_archives_hold_the_files_at_the_zip_root_and_remove_the_sources()
        {
            var archive = Path.Combine(_root, "Archive");
            // A single file is zipped under its own base name with a ".Zip" extension. The list of
            // files on the next line is zipped together under the name given.
            Assert.True(FileUtility.ArchiveFile(Make("a.xml"), archive, true));
            Assert.True(FileUtility.ArchiveFile(new[] { Make("b.txt"), Make("c.txt") }, archive, true, "all.zip"));

            var day = Path.Combine(archive, DateTime.Now.ToString("yyyyMMdd"));
            Assert.Equal(new[] { "a.Zip", "all.zip" }, Names(Directory.GetFiles(day)));
            using (var zip = ZipFile.Read(Path.Combine(day, "a.Zip")))
                Assert.Equal("a.xml", Assert.Single(zip.Entries).FileName);
            using (var zip = ZipFile.Read(Path.Combine(day, "all.zip")))
                Assert.Equal(new[] { "b.txt", "c.txt" }, zip.Entries.Select(e => e.FileName).OrderBy(n => n));
            // Both archive calls remove their source files, so the root ends up holding only the
            // Archive folder.
            Assert.Empty(Directory.GetFiles(_root));
        }

        [Fact]
        public void DeleteArchivedFiles_removes_only_dated_folders_older_than_the_limit()
        {
            var archive = Path.Combine(_root, "Archive");
            var today = DateTime.Now.ToString("yyyyMMdd");
            // The folders are one with an old date, one named for today, and one whose name is not
            // a date.
            foreach (var d in new[] { "20000101", today, "keep" }) Directory.CreateDirectory(Path.Combine(archive, d));

            // A limit of 0 and a missing folder both return false and delete nothing, as the count
            // of 3 confirms.
            Assert.False(FileUtility.DeleteArchivedFiles(archive, 0));
            Assert.False(FileUtility.DeleteArchivedFiles(Path.Combine(_root, "none"), 30));
            Assert.Equal(3, Directory.GetDirectories(archive).Length);

            // With a 30-day limit only the old dated folder goes. Today's folder is too new, and
            // "keep" is not a date, so it is left alone.
            Assert.True(FileUtility.DeleteArchivedFiles(archive, 30));
            Assert.Equal(new[] { today, "keep" }.OrderBy(n => n), Names(Directory.GetDirectories(archive)));

            // "99999999" has eight digits but is not a valid date, and such a folder makes the
            // purge throw instead of skipping it.
            Directory.CreateDirectory(Path.Combine(archive, "99999999"));
            Assert.Throws<MxFileUtilityException>(() => FileUtility.DeleteArchivedFiles(archive, 30));
        }

        [Fact]
        public void ResolveFileNameTimeStamp_fills_tokens_and_rejects_unknown_ones()
        {
            // "<YYYY><mm>" expands to the year and month, which gives the yyyyMM form checked
            // here.
            Assert.Equal("audit_" + DateTime.Now.ToString("yyyyMM") + "_x.log", FileUtility.ResolveFileNameTimeStamp("audit_<YYYY><mm>_x.log"));
            // A colon is not allowed in a file name, so it is replaced by an underscore.
            Assert.Equal("a_b.log", FileUtility.ResolveFileNameTimeStamp("a:b.log"));
            Assert.Throws<MxException>(() => FileUtility.ResolveFileNameTimeStamp("a<q>.log"));
        }
    }
}
