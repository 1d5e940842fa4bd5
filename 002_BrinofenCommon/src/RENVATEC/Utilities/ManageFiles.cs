using System;
using System.IO;

namespace RENVATEC.Utilities.RENVATECUtils
{
    /// <summary>
    /// Moves processed files into an archive folder beside them (or the folder given), in a
    /// sub-folder and under a name chosen by the two styles.
    /// </summary>
    public static class ManageFiles
    {
        public enum ArchiveFolderStyle
        {
            /// <summary>archive\yyyyMM</summary>
            Monthly,
            /// <summary>archive\yyyy</summary>
            Year,
            /// <summary>archive\yyyy_MM</summary>
            Year_Month,
            /// <summary>archive\yyyy_MM_dd</summary>
            YYYY_MM_DD,
            /// <summary>archive\yyyyMMdd of the file's last write time</summary>
            byModifyDate,
            /// <summary>the archive folder itself</summary>
            ArchiveLocated,
            /// <summary>the archive folder itself, given by the caller</summary>
            CustomSubFolder
        }

        public enum ArchiveFileNameStyle
        {
            /// <summary>name.ext, replacing an earlier copy</summary>
            Original,
            /// <summary>name.ext, replacing an earlier copy</summary>
            keepSameName,
            /// <summary>yyyyMMddHHmmss_name.ext</summary>
            Timestamp,
            /// <summary>name_yyyyMMddHHmmss.ext</summary>
            AppendDateTime,
            /// <summary>name_yyyyMMddHHmmssfff.ext</summary>
            MilliSecondTimeStamp_Defined,
            /// <summary>name.ext.yyyyMMddHHmmss</summary>
            FullFileName
        }

        /// <summary>
        /// Moves the file and returns its new path. A relative archive folder is taken from the
        /// file's own folder; the default is "Archive". A file that is not there is left alone
        /// (null).
        /// </summary>
        public static string ArchiveFile(string filePath, ArchiveFolderStyle folderStyle, ArchiveFileNameStyle fileNameStyle, string archiveDir = "Archive")
        {
            var file = new FileInfo(filePath);
            if (!file.Exists)
                return null;
            var now = DateTime.Now;
            var folder = Path.Combine(file.DirectoryName, archiveDir);
            switch (folderStyle)
            {
                case ArchiveFolderStyle.Monthly: folder = Path.Combine(folder, now.ToString("yyyyMM")); break;
                case ArchiveFolderStyle.Year: folder = Path.Combine(folder, now.ToString("yyyy")); break;
                case ArchiveFolderStyle.Year_Month: folder = Path.Combine(folder, now.ToString("yyyy_MM")); break;
                case ArchiveFolderStyle.YYYY_MM_DD: folder = Path.Combine(folder, now.ToString("yyyy_MM_dd")); break;
                case ArchiveFolderStyle.byModifyDate: folder = Path.Combine(folder, file.LastWriteTime.ToString("yyyyMMdd")); break;
            }
            Directory.CreateDirectory(folder);

            var name = Path.GetFileNameWithoutExtension(file.Name);
            var stamp = now.ToString("yyyyMMddHHmmss");
            switch (fileNameStyle)
            {
                case ArchiveFileNameStyle.Timestamp: name = stamp + "_" + file.Name; break;
                case ArchiveFileNameStyle.AppendDateTime: name = name + "_" + stamp + file.Extension; break;
                case ArchiveFileNameStyle.MilliSecondTimeStamp_Defined: name = name + "_" + now.ToString("yyyyMMddHHmmssfff") + file.Extension; break;
                case ArchiveFileNameStyle.FullFileName: name = file.Name + "." + stamp; break;
                default: name = file.Name; break;
            }
            var target = Path.Combine(folder, name);
            if (File.Exists(target))
                File.Delete(target);
            file.MoveTo(target);
            return target;
        }

        /// <summary>
        /// True when directory\subDirectory exists or could be made.
        /// </summary>
        public static bool CheckDirectoryExistsOrElseCreate(string directory, string subDirectory)
        {
            try
            {
                Directory.CreateDirectory(Path.Combine(directory, subDirectory ?? ""));
                return true;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException)
            {
                return false;
            }
        }

        /// <summary>
        /// Moves every file of the folder into its Archive\yyyy_MM_dd folder, with a time stamp in
        /// the name when asked.
        /// </summary>
        public static void ArchiveExistingFiles(string directory, bool timestamp)
        {
            foreach (var file in Directory.GetFiles(directory))
                ArchiveFile(file, ArchiveFolderStyle.YYYY_MM_DD, timestamp ? ArchiveFileNameStyle.AppendDateTime : ArchiveFileNameStyle.Original);
        }
    }
}
