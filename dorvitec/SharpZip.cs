/*
 * Wraps SharpZipLib to pack a directory tree into a zip stream, to extract a whole archive or a
 * single entry to disk, and to read, add and delete entries of a ZipFile opened from a path.
 * Packing runs GetZippedMemoryStream, then _AddFiles2OutputStream, AddDirectory2OutputStream,
 * AddFile2OutputStream and AddDataToZip, and each file's entry name is its path with the base
 * directory cut off. Extraction reads entries in order with a ZipInputStream and checks each
 * destination with EnsureInsideFolder before writing. Each entry edit on a ZipFile first commits
 * any pending update, then wraps its change in its own BeginUpdate/CommitUpdate pair.
 */
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace dorvitec
{
    /// <summary>
    /// Only static helpers; the one piece of instance state lives in the nested data source class.
    /// </summary>
    public sealed class SharpZip
    {
        /// <summary>
        /// Builds a ZipOutputStream at the maximum deflate level; the password, stream ownership
        /// and Zip64 mode set here apply to every entry later put into it. With pbIsStreamOwner
        /// true, closing the zip stream also closes poStream.
        /// </summary>
        public static ZipOutputStream CreateOutputStream(Stream poStream, string psPassword, bool pbIsStreamOwner = true, UseZip64 peUseZip64 = UseZip64.On)
        {
            ZipOutputStream o = new ZipOutputStream(poStream);

            o.SetLevel(Deflater.BEST_COMPRESSION);
            o.Password = psPassword;
            o.IsStreamOwner = pbIsStreamOwner;
            o.UseZip64 = peUseZip64;
            
            return o;
        }

        /// <summary>
        /// Writes every file under psBaseDir that matches psSearchPattern, subfolders included,
        /// into the caller's poZOStream, with names relative to psBaseDir. poZOStream is disposed
        /// by the using block in _AddFiles2OutputStream before this returns, so it cannot take
        /// further entries afterwards.
        /// </summary>
        public static void GetZippedMemoryStream(string psBaseDir, Stream poStream, ZipOutputStream poZOStream, string psSearchPattern = "*.*", UseZip64 peUseZip64 = UseZip64.On)
        {
            SharpZip._AddFiles2OutputStream(psBaseDir, poStream, psSearchPattern, true, "", "", "", poZOStream, false, peUseZip64, false);
        }

        /// <summary>
        /// Checks that psBaseDir exists and opens psZipFilename as an input archive when that file
        /// exists. It builds an output stream over poOutputStream only when none was passed in,
        /// then adds the files inside a using block that disposes poZOStream on every path.
        /// </summary>
        private static void _AddFiles2OutputStream(string psBaseDir, Stream poOutputStream, string psSearchPattern = "*.*", bool pbIncludeSubDirs = true, string psOutputPassword = "", string psZipFilename = "", string psZipFilePassword = "", ZipOutputStream poZOStream = null, bool pbIsStreamOwner = true, UseZip64 peUseZip64 = UseZip64.On, bool pbIncludeBaseDir = false)
        {
            ZipInputStream zis = null;

            // A missing base directory throws before any archive is opened or any output stream is
            // created.
            if (!Directory.Exists(psBaseDir))
            {
                throw new Exception("_AddFiles2OutputStream.BaseDir: '" + psBaseDir + "' not found");
            }

            if (File.Exists(psZipFilename))
            {
                zis = new ZipInputStream(new FileStream(psZipFilename, FileMode.Open));
                zis.Password = psZipFilePassword;
            }

            // A stream passed in by the caller keeps its own settings; psOutputPassword,
            // pbIsStreamOwner and peUseZip64 apply only to a stream built here.
            if (poZOStream == null)
            {
                poZOStream = SharpZip.CreateOutputStream(poOutputStream, psOutputPassword, pbIsStreamOwner, peUseZip64);
            }

            using (poZOStream)
            {
                SharpZip.AddDirectory2OutputStream(psBaseDir, poZOStream, zis, psSearchPattern, pbIncludeSubDirs, pbIncludeBaseDir);

                // The check uses exact type equality, so a subclass of FileStream does not take
                // this branch and is handled only by the dispose at the end of the using block.
                if (poOutputStream.GetType() == typeof(FileStream))
                {
                    poZOStream.Finish();
                    poZOStream.Close();
                }
            }
        }

        /// <summary>
        /// Collects the full paths of the matching files and adds them one at a time, in the order
        /// Directory.GetFiles returns them, with psBaseDir as the prefix to strip.
        /// </summary>
        private static void AddDirectory2OutputStream(string psBaseDir, ZipOutputStream poZOStream, ZipInputStream poZIStream, string psSearchPattern, bool pbIncludeSubDirs = true, bool pbIncludeBaseDir = false)
        {
            List<string> loFiles2Zip = new List<string>();

            loFiles2Zip.AddRange(SharpZip.GetFQFilesToZip(psBaseDir, psSearchPattern, pbIncludeSubDirs));

            foreach (string file2zip in loFiles2Zip)
            {
                SharpZip.AddFile2OutputStream(psBaseDir, file2zip, poZOStream);
            }
        }

        /// <summary>
        /// Derives the entry name from the full path. For example, base C:\data and file
        /// C:\data\sub\a.txt give \sub\a.txt; FixFileNamePraefix then drops the leading backslash
        /// to give sub\a.txt, and ZipEntry.CleanName turns that into sub/a.txt.
        /// </summary>
        private static void AddFile2OutputStream(string psBaseDir, string psFQFile2Zip, ZipOutputStream poZOStream)
        {
            using (FileStream fs = System.IO.File.OpenRead(psFQFile2Zip))
            {
                ZipEntry entry = new ZipEntry(ZipEntry.CleanName(SharpZip.FixFileNamePraefix(SharpZip.GetPathInZip(psBaseDir, psFQFile2Zip))));

                // The entry's timestamp is the time of zipping, not the file's last-write time.
                entry.DateTime = DateTime.Now;

                // The size comes from the open handle, so the entry records the file's length at
                // the moment it was opened.
                entry.Size = fs.Length;

                // Setup the data source
                SharpZip.AddDataToZip(poZOStream, entry, fs);

                fs.Close();
            }
        }

        /// <summary>
        /// Starts a new entry, which closes the previous entry in the same stream. It then copies
        /// poZipData from its current position to the end in 65535-byte chunks. Read returns 0 at
        /// the end, so an empty file still gets an entry, just one with no data.
        /// </summary>
        private static void AddDataToZip(ZipOutputStream poZOStream, ZipEntry poZipEntry, Stream poZipData)
        {
            poZOStream.PutNextEntry(poZipEntry);

            byte[] buffer = new byte[65535];

            int sourceBytes;

            while ((sourceBytes = poZipData.Read(buffer, 0, buffer.Length)) > 0)
            {
                poZOStream.Write(buffer, 0, sourceBytes);
            }
        }

        /// <summary>
        /// Writes every file entry of the archive under psTargetFolder. With folders kept, a/b.txt
        /// lands at target\a\b.txt after its folder is created. When flattened, only b.txt is kept,
        /// so entries with the same file name in different folders are written over one another in
        /// archive order. Returns true once all entries are read; any failure surfaces as an
        /// exception.
        /// </summary>
        public static bool Unzip(string psFQZipFileName, string psTargetFolder, bool pbFlattenFolders = false)
        {
            bool lbRet = false;

            using (ZipInputStream s = new ZipInputStream(File.OpenRead(psFQZipFileName)))
            {

                ZipEntry theEntry;
                while ((theEntry = s.GetNextEntry()) != null)
                {

                    string cleanEntryName = theEntry.Name.Replace("/", "\\");

                    string fileName = null;

                    if (pbFlattenFolders)
                    {
                        fileName = Path.Combine(psTargetFolder, Path.GetFileName(cleanEntryName));
                    }
                    else
                    {
                        fileName = Path.Combine(psTargetFolder, cleanEntryName);
                        // The check runs before CreateDirectory, so an entry such as ..\x is
                        // rejected before any folder is made for it.
                        SharpZip.EnsureInsideFolder(psTargetFolder, fileName);
                        // For a directory entry, its own path is created; for a file entry, its
                        // parent folder is created.
                        Directory.CreateDirectory(theEntry.IsDirectory ? fileName : Path.GetDirectoryName(fileName));
                    }
                    // A directory entry has no data; its folder was made above (none when flattened).
                    if (theEntry.IsDirectory) continue;
                    // Repeated here because the flattened branch skips the earlier check.
                    SharpZip.EnsureInsideFolder(psTargetFolder, fileName);
                    using (FileStream streamWriter = File.Create(fileName))
                    {
                        byte[] data = new byte[4096];
                        // The ZipInputStream yields only the current entry's decompressed data, so
                        // this copy stops at the end of that entry.
                        StreamUtils.Copy(s, streamWriter, data);
                    }
                }
                lbRet = true;
            }
            return lbRet;
        }

        /// <summary>
        /// Extracts the first entry whose name matches psFQZipEntryName, ignoring case. It opens
        /// the archive as a ZipFile to confirm that a file entry of that name exists, then scans it
        /// again with a ZipInputStream to copy the data. Returns false when no file entry matches.
        /// </summary>
        public static bool UnzipFileEntry(string psFQZipFileName, string psFQZipEntryName, string psTargetFolder, bool pbFlattenFolder = false, string psExtractedFileName = "")
        {
            bool lbRet = false;

            // This using statement has no braces and covers the if statement that follows, so the
            // ZipFile stays open for the whole extraction.
            using (ZipFile zipEntryFile = SharpZip.LoadFile(psFQZipFileName))

            if (zipEntryFile != null)
            {
                if (SharpZip.GetEntry(zipEntryFile, psFQZipEntryName) != null)
                {
                    using (ZipInputStream s = new ZipInputStream(File.OpenRead(psFQZipFileName)))
                    {

                        ZipEntry theEntry;
                        while ((theEntry = s.GetNextEntry()) != null)
                        {
                            // ToUpper on both sides makes the match case-insensitive under the
                            // current culture.
                            if (theEntry.Name.ToUpper() == psFQZipEntryName.ToUpper())
                            {
                                if (string.IsNullOrWhiteSpace(psExtractedFileName))
                                {
                                    psExtractedFileName = theEntry.Name.Replace("/", "\\");
                                }
                                else
                                {
                                    // When a new name is given, the entry's folder is kept and
                                    // only the file name changes: entry docs/a.txt with name b.txt
                                    // becomes docs\b.txt.
                                    psExtractedFileName = Path.Combine(Path.GetDirectoryName(theEntry.Name.Replace("/", "\\")), psExtractedFileName);
                                }
                                
                                string fileName = null;

                                if (pbFlattenFolder)
                                {
                                    fileName = Path.Combine(psTargetFolder, Path.GetFileName(psExtractedFileName));
                                }
                                else
                                {
                                    fileName = Path.Combine(psTargetFolder, psExtractedFileName);
                                    SharpZip.EnsureInsideFolder(psTargetFolder, fileName);
                                    Directory.CreateDirectory(Path.GetDirectoryName(fileName));
                                }
                                SharpZip.EnsureInsideFolder(psTargetFolder, fileName);
                                using (FileStream streamWriter = File.Create(fileName))
                                {
                                    byte[] data = new byte[4096];
                                    StreamUtils.Copy(s, streamWriter, data);
                                }

                                // The break stops at the first match, so later entries with the
                                // same name are not written.
                                lbRet = true;
                                break;
                            }
                        }
                    }
                }
            }

            return lbRet;
        }

        /// <summary>
        /// Resolves both paths to absolute form and throws unless the file path starts with the
        /// target folder plus a trailing separator. The separator matters: with target C:\out, the
        /// path C:\outer\x fails while C:\out\x passes. An empty or null target stands for the
        /// current directory, and the comparison ignores case.
        /// </summary>
        private static void EnsureInsideFolder(string psTargetFolder, string psFileName)
        {
            string lsBase = Path.GetFullPath(string.IsNullOrEmpty(psTargetFolder) ? "." : psTargetFolder);
            string lsSep = Path.DirectorySeparatorChar.ToString();

            if (!lsBase.EndsWith(lsSep))
            {
                lsBase = lsBase + lsSep;
            }

            string lsFull = Path.GetFullPath(psFileName);

            if (!lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase))
            {
                throw new Exception("Entry '" + psFileName + "' is outside of target folder '" + psTargetFolder + "'");
            }
        }

        /// <summary>
        /// Directory.GetFiles returns paths that begin with psBaseDir exactly as it was passed, and
        /// GetPathInZip relies on that to strip the prefix.
        /// </summary>
        private static string[] GetFQFilesToZip(string psBaseDir, string psSearchPattern, bool pbIncludeSubDirs)
        {
            return Directory.GetFiles(psBaseDir, psSearchPattern, (pbIncludeSubDirs == true) ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
        }

        /// <summary>
        /// Cuts baseFolder off the front of path using a case-sensitive prefix test: C:\data and
        /// C:\data\a.txt give \a.txt. A path not under baseFolder is returned whole, a null path
        /// gives null, and a null base returns the path unchanged.
        /// </summary>
        private static string GetPathInZip(string baseFolder, string path)
        {
            if (path == null)
            {
                return null;
            }

            if (baseFolder == null)
            {
                return path;
            }

            if (!path.StartsWith(baseFolder))
            {
                return path;
            }

            return path.Remove(0, baseFolder.Length);
        }

        /// <summary>
        /// Removes at most one leading '.' and then at most one leading backslash, in that order.
        /// So .\a.txt and \a.txt both become a.txt, while ..\a becomes .\a.
        /// </summary>
        private static string FixFileNamePraefix(string psFileName)
        {
            if (psFileName.StartsWith("."))
            {
                psFileName = psFileName.Remove(0, 1);
            }

            if (psFileName.StartsWith("\\"))
            {
                psFileName = psFileName.Remove(0, 1);
            }

            return psFileName;
        }

        /// <summary>
        /// Returns the full name of the first entry whose name ends with psEntryName, ignoring
        /// case, or null if none does. The suffix test ignores folder boundaries: with entries
        /// x/data.txt and a.txt in that order, searching for a.txt returns x/data.txt.
        /// </summary>
        public static string FindEntryAndReturnPath(string psFQZipFile, string psEntryName)
        {
            string lsRet = null;

            ZipEntry theEntry = null;

            using (ZipInputStream s = new ZipInputStream(File.OpenRead(psFQZipFile)))
            {
                while ((theEntry = s.GetNextEntry()) != null)
                {
                    int liEntryLength = psEntryName.Length;

                    string lsEntryName = theEntry.Name;

                    if (liEntryLength <= lsEntryName.Length)
                    {
                        if (lsEntryName.Substring(lsEntryName.Length - liEntryLength).ToUpper() == psEntryName.ToUpper())
                        {
                            lsRet = lsEntryName;

                            break;
                        }
                    }
                }
            }

            return lsRet;
        }

        /// <summary>
        /// Writes an archive with no entries. Returns false for a blank name, or when the file
        /// exists and pbOverwrite is false; otherwise it creates the file and returns true.
        /// </summary>
        public static bool CreateFile(string psFQZipFilename, bool pbOverwrite, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            bool lbRet = false;

            bool lbCreateFile = true;

            if (!string.IsNullOrWhiteSpace(psFQZipFilename))
            {
                if (File.Exists(psFQZipFilename))
                {
                    if (pbOverwrite)
                    {
                        lbCreateFile = true;
                    }
                    else
                    {
                        lbCreateFile = false;
                    }
                }

                if (lbCreateFile)
                {
                    using (ZipFile zip = ZipFile.Create(psFQZipFilename))
                    {
                        zip.IsStreamOwner = true;

                        zip.Password = psPassword;
                        
                        zip.UseZip64 = peUseZip64;

                        // The empty BeginUpdate/CommitUpdate pair is what writes the archive
                        // structure into the new file.
                        zip.BeginUpdate();

                        zip.CommitUpdate();

                        zip.Close();

                        lbRet = true;
                    }
                }
            }

            return lbRet;
        }

        /// <summary>
        /// Opens an existing archive and throws if the path is missing. The returned ZipFile owns
        /// its file handle, so the caller must dispose it to release the file.
        /// </summary>
        public static ZipFile LoadFile(string psFQZipFilename, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            if (!File.Exists(psFQZipFilename))
            {
                throw new Exception("LoadZipFile: '" + psFQZipFilename + "' not found");
            }

            ZipFile loZip = new ZipFile(psFQZipFilename);

            loZip.IsStreamOwner = true;

            loZip.Password = psPassword;

            loZip.UseZip64 = peUseZip64;

            return loZip;
        }

        /// <summary>
        /// Opens the archive, first creating an empty one without overwrite when none exists.
        /// Returns null when CreateFile reports false, for example for a blank path.
        /// </summary>
        public static ZipFile CreateAndLoad(string psFQZipFilename, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            ZipFile loZip = null;

            if (File.Exists(psFQZipFilename))
            {
                loZip = LoadFile(psFQZipFilename, psPassword, peUseZip64);
            }
            else if (!File.Exists(psFQZipFilename) && CreateFile(psFQZipFilename, false, psPassword))
            {
                loZip = LoadFile(psFQZipFilename, psPassword, peUseZip64);
            }

            return loZip;
        }

        /// <summary>
        /// Scans every entry and compares only directory entries with psFolderPath as given,
        /// ignoring case.
        /// </summary>
        public static bool FolderExists(ZipFile poZip, string psFolderPath)
        {
            bool lbRet = false;

            foreach (ZipEntry entry in poZip)
            {
                if ((entry.IsDirectory == true)
                    && (entry.Name.ToUpper().Equals(psFolderPath.ToUpper())))
                {
                    lbRet = true;

                    break;
                }
            }
            return lbRet;
        }

        /// <summary>
        /// Adds a directory entry named psFolderPath plus '/' when FolderExists finds none. Any
        /// pending update is committed first so the new BeginUpdate/CommitUpdate pair starts clean,
        /// and the change is committed before the method returns.
        /// </summary>
        public static void CreateFolderEntry(ZipFile poZip, string psFolderPath)
        {
            if (!SharpZip.FolderExists(poZip, psFolderPath))
            {
                if (poZip.IsUpdating)
                {
                    poZip.CommitUpdate();
                }

                poZip.BeginUpdate();

                poZip.AddDirectory(psFolderPath + "/");

                poZip.CommitUpdate();
            }
        }

        /// <summary>
        /// Searches file entries one by one, ignoring case, and returns null when none matches,
        /// including when the name belongs only to a directory entry.
        /// </summary>
        public static ZipEntry GetEntry(ZipFile poZip, string psFQFilename)
        {
            ZipEntry loEntry = null;

            string lsFQFilename = psFQFilename.ToUpper();

            foreach (ZipEntry entry in poZip)
            {
                if ((entry.IsDirectory == false) && (entry.Name.ToUpper().Equals(lsFQFilename)))
                {
                    loEntry = entry;
                    break;
                }
            }

            return loEntry;
        }

        /// <summary>
        /// Returns every entry whose name starts with psFolderPath, ignoring case, except an entry
        /// equal to it, so files and subfolders at any depth are included. Because the test is a
        /// plain prefix, doc also matches docs/a.txt; passing the trailing '/' limits the result to
        /// that one folder.
        /// </summary>
        public static List<ZipEntry> GetFolderEntries(ZipFile poZip, string psFolderPath)
        {
            List<ZipEntry> loFiles = new List<ZipEntry>();

            foreach (ZipEntry entry in poZip)
            {
                if (entry.Name.ToUpper().StartsWith(psFolderPath.ToUpper()) && (entry.Name.ToUpper().Equals(psFolderPath.ToUpper()) == false))
                {
                    loFiles.Add(entry);
                }
            }

            return loFiles;
        }

        /// <summary>
        /// FindEntry's true argument makes the lookup ignore case, and it returns -1 when nothing
        /// matches. Directory entries count here, unlike in GetEntry.
        /// </summary>
        public static bool EntryExists(ZipFile poZip, string psFQFilename)
        {
            return (poZip.FindEntry(psFQFilename, true) >= 0);
        }

        /// <summary>
        /// Replaces or adds an entry holding pbyteContent. An existing file entry of that name is
        /// first deleted in its own committed update; if the name belongs only to a directory
        /// entry, DeleteEntry throws. The bytes are then added and committed, and the method
        /// returns true whenever it does not throw.
        /// </summary>
        public static bool AddEntryBytes(ZipFile poZipFile, string psEntryName, byte[] pbyteContent)
        {
            bool lbRet = false;

            if (SharpZip.EntryExists(poZipFile, psEntryName))
            {
                SharpZip.DeleteEntry(poZipFile, psEntryName);
            }

            if (poZipFile.IsUpdating)
            {
                poZipFile.CommitUpdate();
            }

            poZipFile.BeginUpdate();

            // Writing leaves Position at the end of the stream; SetStream rewinds it to 0 so the
            // library reads the data from the start.
            MemoryStream ms = new MemoryStream();

            ms.Write(pbyteContent, 0, pbyteContent.Length);

            ZipEntry nextEntry = new ZipEntry(psEntryName);
            nextEntry.DateTime = DateTime.Now;
            nextEntry.Size = ms.Length;

            CustomStaticDataSource dataSource = new CustomStaticDataSource();
            dataSource.SetStream(ms);

            // Add only queues the entry; the data source is read when CommitUpdate runs.
            poZipFile.Add(dataSource, nextEntry);

            poZipFile.CommitUpdate();

            lbRet = true;

            return lbRet;
        }

        /// <summary>
        /// Removes the given entry in its own update. The catch rethrows the exception unchanged,
        /// so the caller receives it with its stack trace intact.
        /// </summary>
        public static void DeleteEntry(ZipFile poZip, ZipEntry poEntry)
        {
            try
            {
                if (poZip.IsUpdating)
                {
                    poZip.CommitUpdate();
                }

                poZip.BeginUpdate();

                poZip.Delete(poEntry);

                poZip.CommitUpdate();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Finds the first file entry with that name, ignoring case, and deletes it in its own
        /// update. A name that is missing, or that belongs only to a directory, throws.
        /// </summary>
        public static void DeleteEntry(ZipFile poZip, string psFQFilename)
        {
            try
            {
                ZipEntry loEntry = null;

                string lsFQFilename = psFQFilename.ToUpper();

                foreach (ZipEntry entry in poZip)
                {
                    if ((entry.IsDirectory == false) && (entry.Name.ToUpper().Equals(lsFQFilename)))
                    {
                        loEntry = entry;
                        break;
                    }
                }

                if (loEntry != null)
                {
                    if (poZip.IsUpdating)
                    {
                        poZip.CommitUpdate();
                    }

                    poZip.BeginUpdate();

                    poZip.Delete(loEntry);

                    poZip.CommitUpdate();
                }
                else
                {
                    throw new Exception("Entry '" + psFQFilename + "' not found");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Decodes the entry's bytes as UTF-8; an unknown name throws inside ExtractEntryBytes.
        /// </summary>
        public static string ExtractEntryString(ZipFile poZip, string psFQFilename)
        {
            return Encoding.UTF8.GetString(ExtractEntryBytes(poZip, psFQFilename));
        }

        /// <summary>
        /// Returns a reader over the entry's decompressed data. The reader draws from poZip, so
        /// poZip must stay open while it is used, and the caller must dispose the reader. An
        /// unknown name throws; a name that exists only as a directory returns null.
        /// </summary>
        public static StreamReader ExtractEntryStream(ZipFile poZip, string psFQFilename)
        {
            StreamReader loSR = null;

            if (SharpZip.EntryExists(poZip, psFQFilename))
            {
                ZipEntry loEntry = GetEntry(poZip, psFQFilename);

                if (loEntry != null)
                {
                    loSR = new StreamReader(poZip.GetInputStream(loEntry));
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return loSR;
        }

        /// <summary>
        /// Decompresses the whole entry into a new MemoryStream and returns it undisposed. Its
        /// Position is left at the end, so a reader must rewind it first.
        /// </summary>
        public static MemoryStream ExtractEntryMemoryStream(ZipFile poZipFile, ZipEntry poZipEntry)
        {
            MemoryStream loMemoryStream = null;

            using (Stream sourceStream = poZipFile.GetInputStream(poZipEntry))
            {
                byte[] buffer = new byte[4096];

                MemoryStream targetStream = new MemoryStream();
                {
                    StreamUtils.Copy(sourceStream, targetStream, buffer);
                    loMemoryStream = targetStream;
                }
            }
            return loMemoryStream;
        }

        /// <summary>
        /// Uses the same lookup as ExtractEntryStream but copies the entry into an array in
        /// 4096-byte steps and closes the entry stream before returning. An unknown name throws; a
        /// directory-only name returns null.
        /// </summary>
        public static byte[] ExtractEntryBytes(ZipFile poZip, string psFQFilename)
        {
            byte[] lbyteContent = null;

            if (SharpZip.EntryExists(poZip, psFQFilename))
            {
                ZipEntry loEntry = GetEntry(poZip, psFQFilename);

                if (loEntry != null)
                {
                    using (Stream loEntryStream = poZip.GetInputStream(loEntry))
                    {
                        byte[] loBytes = new byte[4096];

                        using (MemoryStream loMemstm = new MemoryStream())
                        {
                            StreamUtils.Copy(loEntryStream, loMemstm, loBytes);

                            lbyteContent = loMemstm.ToArray();
                        }
                    }
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return lbyteContent;
        }

        /// <summary>
        /// Reads the reader's stream to its end in blocks of 4097 bytes. A Read that returns 0
        /// marks the end, so an empty stream yields an empty array.
        /// </summary>
        private static byte[] ReadAllBytes(BinaryReader reader)
        {
            using (var ms = new MemoryStream())
            {
                const int bufferSize = 4097;
                byte[] buffer = new byte[bufferSize];

                int count;
                do
                {
                    count = reader.Read(buffer, 0, buffer.Length);
                    if (count > 0)
                    {
                        ms.Write(buffer, 0, count);
                    }
                }
                while (count != 0);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// Lets ZipFile.Add read from an in-memory stream: GetSource returns the stream given to
        /// SetStream, which has already been rewound to 0. SetStream must be called before the
        /// update commits, or GetSource returns null.
        /// </summary>
        private class CustomStaticDataSource : IStaticDataSource
        {
            private Stream _stream;

            public Stream GetSource()
            {
                return _stream;
            }

            public void SetStream(Stream inputStream)
            {
                _stream = inputStream;
                _stream.Position = 0;
            }
        }
    }
}
