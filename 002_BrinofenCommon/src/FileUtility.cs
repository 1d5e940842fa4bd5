using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text.RegularExpressions;
using Ionic.Zip;
using Brinofen.Common.Exceptions;

namespace Brinofen.Common
{
    /// <summary>
    /// Provides a set of file utilities.
    /// </summary>
    public static class FileUtility
    {
        static private Regex _invalidChars = new Regex("<|>|\\||\\*|\\\\|/|\\?|:", RegexOptions.Compiled);

        /// <summary>
        /// Replaces invalid file name characters with spaces.
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static string FixFileName(string fileName)
        {
            return _invalidChars.Replace(fileName, " ");
        }

        /// <summary>
        /// Gets list of filenames.
        /// </summary>
        /// <param name="filePath">Physical path to the file included file name.</param>
        /// <param name="fileMask">The file specification to consider.</param>
        /// <returns>Array of files matching the file specification or null if none found.</returns>
        public static FileInfo[] GetFileList(string filePath, string fileMask)
        {
            // Get path to data file
            FileInfo[] filelst = null;

            if (String.IsNullOrEmpty(filePath))
            {
                throw new MxFileUtilityException("Error: Directory for data not set.", filePath);
            }

            // Only the file-name part of fileMask is used as the pattern. GetFiles returns an
            // empty array, not null, when nothing matches.
            if (!Directory.Exists(filePath))
            {
                throw new MxFileUtilityException("Error: Directory containing data doesn't exist.", filePath);
            }

            // Retrieve array of file names (to handle multiple file best practice
            filelst = new DirectoryInfo(filePath).
                                         GetFiles(Path.GetFileName(fileMask));
            return filelst;
        }

        /// <summary>
        /// Deletes old archived files based on archive path and the specified obsolete length of times.
        /// </summary>
        /// <param name="archivePath"></param>
        /// <param name="daysBeforeObsolete"></param>
        /// <returns></returns>
        public static bool DeleteArchivedFiles(string archivePath, int daysBeforeObsolete)
        {
            if (String.IsNullOrEmpty(archivePath) || !System.IO.Directory.Exists(archivePath))
                return false;

            // Zero or negative days returns false without deleting anything, so a zero setting
            // cannot purge every folder before today.
            if (daysBeforeObsolete <= 0)
                return false;

            DateTime dtOld = DateTime.Now.AddDays(-daysBeforeObsolete);

            // The appended separator makes GetDirectoryName return archivePath itself rather than
            // its parent; for example, "D:\Arch" becomes "D:\Arch\" and yields "D:\Arch".
            DirectoryInfo[] archiveDir = new DirectoryInfo(Path.GetDirectoryName(archivePath + Path.DirectorySeparatorChar))
                                            .GetDirectories();

            foreach (DirectoryInfo dir in archiveDir)
            {
                try
                {
                    // Only all-digit folder names are considered, so other subfolders are never
                    // deleted. An all-digit name that is not a valid yyyyMMdd date makes
                    // ParseExact throw, and that failure ends the purge.
                    if (IsNumericString(dir.Name))//only delete folder with numeric names
                    {
                        // A folder name parses as midnight of its day. With 30 days, the folder
                        // dated exactly 30 days ago is also deleted whenever the job runs after
                        // midnight.
                        if (DateTime.ParseExact(dir.Name, "yyyyMMdd", null) < dtOld)
                        { dir.Delete(true); }
                    }
                }
                catch (Exception e)
                {
                    // The first failure stops the loop, and the remaining folders are left in
                    // place.
                    throw new MxFileUtilityException(String.Format(
                       "Exception: Deleting old archive directory:[{0}]. Exception: {1}",
                       dir.FullName, e), dir.FullName);
                }
            }

            return true;
        }

        /// <summary>
        /// Archives the specified file name.
        /// </summary>
        /// <param name="file">Specified fileInfo object.</param>
        /// <param name="archivePath">Specify the path of the archive.</param>
        /// <returns></returns>
        public static bool ArchiveFile(FileInfo file, string archivePath)
        {
            // An empty archivePath returns true without moving the file.
            if (!String.IsNullOrEmpty(archivePath))
            {
                try
                {
                    string strDatetimeFolder = CreateDateTimeDirStructure(archivePath);

                    if (strDatetimeFolder.Length > 0)
                    {
                        // The suffix runs to the second; for example, "a.csv" becomes
                        // "a_yyyyMMddHHmmss.csv". Two archives with the same name within one
                        // second collide, and File.Move throws.
                        File.Move(file.FullName, Path.Combine(strDatetimeFolder,
                            Path.GetFileNameWithoutExtension(file.Name) + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + file.Extension));
                    }
                    else
                    {
                        throw new MxFileUtilityException("Error: [ArchiveFile] - Failed to archive", file.FullName);
                    }

                }
                catch (Exception ex)
                {
                    // Every failure, including the inner MxFileUtilityException, is rewrapped, so
                    // callers see a single exception type.
                    throw new MxFileUtilityException(String.Format(
                       "Exception: [ArchiveFile] - {0}", ex), file.FullName);
                }
            }
            return true;
        }

        /// <summary>
        /// Archives the specified file list.
        /// </summary>
        /// <param name="fileList">List of files to archive.</param>
        /// <param name="archivePath">Specify the path of the archive.</param>
        /// <returns></returns>
        public static bool ArchiveFile(FileInfo[] fileList, string archivePath)
        {
            bool result = true;
            // The result reflects only the last file. A failure throws midway, leaving earlier
            // files moved and later ones in place.
            foreach (FileInfo file in fileList)
            {
                result = ArchiveFile(file, archivePath);
            }

            return result;
        }

        /// <summary>
        /// Archives the file and compress. If compress is false, it calls <see cref="Brinofen.Common.FileUtility.ArchiveFile(FileInfo, string)">ArchiveFile</see> method
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="archivePath">The archive path.</param>
        /// <param name="compress">if set to <c>true</c> [compress].</param>
        /// <returns></returns>
        public static bool ArchiveFile(FileInfo file, string archivePath, bool compress)
        {
            // A null name makes CompressArchiveFile derive the zip name from the file name.
            if (!compress)
                return ArchiveFile(file, archivePath);
            else
                return CompressArchiveFile(file, archivePath, null);
        }

        /// <summary>
        /// Archives the file and compress. If compress is false, it calls <see cref="Brinofen.Common.FileUtility.ArchiveFile(FileInfo, string)">ArchiveFile</see> method
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="archivePath">The archive path.</param>
        /// <param name="compress">if set to <c>true</c> [compress].</param>
        /// <param name="compressFileName">Name of the compress file.</param>
        /// <returns></returns>
        public static bool ArchiveFile(FileInfo file, string archivePath, bool compress, string compressFileName)
        {
            if (!compress)
                return ArchiveFile(file, archivePath);
            else
                return CompressArchiveFile(file, archivePath, compressFileName);
        }

        /// <summary>
        /// Archives the file and compress. If compress is false, it calls <see cref="Brinofen.Common.FileUtility.ArchiveFile(FileInfo[], string)">ArchiveFile</see> method
        /// </summary>
        /// <param name="fileList">The file list.</param>
        /// <param name="archivePath">The archive path.</param>
        /// <param name="compress">if set to <c>true</c> [compress].</param>
        /// <param name="compressFileName">Name of the compress file.</param>
        /// <returns></returns>
        public static bool ArchiveFile(FileInfo[] fileList, string archivePath, bool compress, string compressFileName)
        {
            if (!compress)
                return ArchiveFile(fileList, archivePath);
            else
                return CompressArchiveFile(fileList, archivePath, compressFileName);
        }

        /// <summary>
        /// Compresses the file and archives it.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="archivePath">The archive path.</param>
        /// <param name="compressFileName">Name of the compress file.</param>
        /// <returns></returns>
        public static bool CompressArchiveFile(FileInfo file, string archivePath, string compressFileName)
        {
            if (!String.IsNullOrEmpty(archivePath))
            {
                try
                {
                    string strDatetimeFolder = CreateDateTimeDirStructure(archivePath);

                    if (!String.IsNullOrEmpty(strDatetimeFolder))
                    {
                        string strArchivedFileName = Path.Combine(strDatetimeFolder, file.Name);
                        // Zip first, delete second: if Save fails, the source file stays in place.
                        if (String.IsNullOrEmpty(compressFileName))
                        {
                            // This derives the zip name from the full archived path; for example,
                            // "...\data.csv" gives "...\data.Zip". If the path has no dot,
                            // LastIndexOf returns -1 and Substring throws.
                            compressFileName = String.Format("{0}.Zip",
                                strArchivedFileName.Substring(0, strArchivedFileName.LastIndexOf('.')));
                        }

                        //Compress and archive the file
                        using (ZipFile zip = new ZipFile())
                        {
                            // The empty directory path stores the file at the root of the zip,
                            // without its folders.
                            zip.AddFile(file.FullName, "");
                            // Path.Combine returns compressFileName unchanged when it is rooted,
                            // as the derived name is.
                            zip.Save(Path.Combine(strDatetimeFolder, compressFileName));
                        }

                        //Delete the file
                        File.Delete(file.FullName);
                    }
                    else
                    {
                        throw new MxFileUtilityException("Error: [ArchiveFile] - Failed to archive", file.FullName);
                    }

                }
                catch (Exception ex)
                {
                    throw new MxFileUtilityException(String.Format(
                       "Exception: [ArchiveFile] - {0}", ex), file.FullName);
                }
            }
            return true;
        }

        /// <summary>
        /// Compresses the file and archives it.
        /// </summary>
        /// <param name="fileList">The file list.</param>
        /// <param name="archivePath">The archive path.</param>
        /// <param name="compressFileName">Name of the compress file.</param>
        /// <returns></returns>
        public static bool CompressArchiveFile(FileInfo[] fileList, string archivePath, string compressFileName)
        {
            // Unlike the single-file overload, an empty archivePath is not skipped here; the dated
            // folder is then created relative to the current directory. Errors are not wrapped in
            // MxFileUtilityException.
            string strDatetimeFolder = CreateDateTimeDirStructure(archivePath);

            if (!String.IsNullOrEmpty(strDatetimeFolder))
            {
                //Compress and archive the file
                using (ZipFile zip = new ZipFile())
                {
                    foreach (FileInfo file in fileList)
                    {
                        zip.AddFile(file.FullName, "");
                    }
                    // No name is derived here, so compressFileName must be set; null makes
                    // Path.Combine throw.
                    zip.Save(Path.Combine(strDatetimeFolder, compressFileName));
                }

                //Delete the file
                foreach (FileInfo file in fileList)
                {
                    // Sources are deleted only after the whole zip has been saved.
                    File.Delete(file.FullName);
                }
            }
            else
            {
                throw new MxFileUtilityException("Error: [ArchiveFile] - Failed to archive files", compressFileName);
            }

            return true;
        }

        /// <summary>
        /// Creates the date time dir structure.
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static string CreateDateTimeDirStructure(string filePath)
        {
            string strDatetimeFolder;
            try
            {
                //Get the current dir folder based on yyyymmdd
                strDatetimeFolder = Path.Combine(filePath, DateTime.Now.ToString("yyyyMMdd"));
                if (!Directory.Exists(strDatetimeFolder))
                {
                    Directory.CreateDirectory(strDatetimeFolder);
                }
            }
            catch (Exception ex)
            {
                throw new MxFileUtilityException(String.Format(
                   "Exception: [ArchiveFile] - {0}", ex), filePath);
            }

            return strDatetimeFolder;
        }

        /// <summary>
        /// Determines whether [is numeric string] [the specified STR text].
        /// </summary>
        /// <param name="strText">Text string.</param>
        /// <returns>
        /// 	<c>true</c> if [is numeric string] [the specified STR text]; otherwise, <c>false</c>.
        /// </returns>
        private static bool IsNumericString(String strText)
        {
            Regex objNotIntPattern = new Regex("[^0-9]");
            // The empty string is excluded explicitly because the pattern does not match it. Null
            // throws.
            return !objNotIntPattern.IsMatch(strText) && strText != "";
        }

        /// <summary>
        /// Resolves the filename time stamp.
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static string ResolveFileNameTimeStamp(string fileName)
        {
            // Now is read once, so all tokens come from the same instant. Tokens are
            // case-insensitive; "<mm>" is the month and "<min>" the minute, so month 3 gives "03".
            DateTime now = DateTime.Now;
            fileName = Regex.Replace(fileName, "<yyyy>", now.Year.ToString(), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<mm>", now.Month.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<dd>", now.Day.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<hh>", now.Hour.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<min>", now.Minute.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<ss>", now.Second.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);

            // Any remaining angle bracket, from an unknown token or a literal one, throws before
            // the name is used.
            if (fileName.Contains("<") | fileName.Contains(">"))
            {
                throw new MxException(String.Format("Filename could not be resolved: {0}", fileName));
            }

            fileName = RENVATEC.Utilities.General.EliminateInvalidCharForFileName(fileName, "_");
            return fileName;
        }
    }
}
