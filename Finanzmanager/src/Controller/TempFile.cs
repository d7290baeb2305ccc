/*
 * Hands out temporary file paths and records each one in a list file under the APPDATA folder, one
 * line per file in the form path|deletion time|tag. A new path reuses the folder of the first
 * listed file whose folder still exists; otherwise it gets a new random folder under the system
 * temp path. CleanUp reads that list, deletes files whose deletion time has passed and removes
 * emptied folders that sit directly in the system temp path. It then rewrites the list with the
 * lines still pending. AddFilenameToCleanupList registers other files for the same cleanup.
 */
using Finanzmanager.Utilities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Finanzmanager.Controller
{
    public class TempFile
    {
        /// <summary>
        /// Separates path, deletion time and tag in each list line. A path or tag containing this
        /// character splits into extra parts, and parts beyond the third are ignored when read
        /// back.
        /// </summary>
        private const string FILE_ENTRY_DELEMITER = "|";

        private const string TempfilePathlistName = "TempfilePathlist.txt";

        /// <summary>
        /// Rebuilt from the APPDATA environment variable on every access.
        /// </summary>
        private static string TempfilePathlist => Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro", TempfilePathlistName);

        private static string GetTempfoldername()
        {
            try
            {
                // Without a list file, a new random folder name under the system temp path is
                // returned; the folder is not created here.
                if (!File.Exists(TempfilePathlist)) return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                var FoundTempfolder = string.Empty;
                var FileSteam = new FileStream(TempfilePathlist, FileMode.Open, FileAccess.Read, FileShare.Read);
                var reader = new StreamReader(FileSteam);

                while (reader.Peek() != -1)
                {
                    var Filename = reader.ReadLine();

                    if (string.IsNullOrEmpty(Filename))
                    {
                        continue;
                    }

                    try
                    {
                        // Only the text before the first delimiter is used, and its folder is
                        // taken. Lines whose folder is gone, or that throw while parsing, are
                        // skipped.
                        Filename = Path.GetDirectoryName(Filename.Split(Convert.ToChar(FILE_ENTRY_DELEMITER))[0]);
                        if (!Directory.Exists(Filename)) continue;
                        FoundTempfolder = Filename;
                        break;
                    }
                    catch (Exception)
                    {
                    }
                }

                reader.Dispose();
                FileSteam.Dispose();
                if (!string.IsNullOrEmpty(FoundTempfolder))
                {
                    return FoundTempfolder;
                }

                // No listed folder still exists, so a new random folder name is used.
                return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            }
            catch (Exception ex)
            {
                throw new Exception("Error in function [GetTempfoldername] Class [Controller.TempFile]", ex);
            }
        }

        private static void WriteFilenameToList(string Filename, DateTime TimeOfDeletion, string Tag = null)
        {
            {
                try
                {
                    // A default time becomes the current time, so the entry is due at the next
                    // CleanUp.
                    if (TimeOfDeletion == default)
                    {
                        TimeOfDeletion = DateTime.Now;
                    }

                    if (Tag == null)
                    {
                        Tag = "[Not specified]";
                    }

                    // create the folder and the file if they don't exist
                    Directory.CreateDirectory(Path.GetDirectoryName(TempfilePathlist));
                    // Creates the list file if it is missing. Opening with FileShare.None fails
                    // while another handle has the file open, which ends in the wrapped exception
                    // below.
                    var steam = new FileStream(TempfilePathlist, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
                    steam.Dispose();

                    // write the path into file
                    using (var sw = File.AppendText(TempfilePathlist))
                    {
                        // The deletion time is written with the current culture's DateTime format.
                        // A line that later fails Common.IsDate is treated as due at once by
                        // GetPartsOfFileEntry.
                        sw.WriteLine($"{Filename}{FILE_ENTRY_DELEMITER}{TimeOfDeletion}{FILE_ENTRY_DELEMITER}{Tag}");
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception("Error in function [WriteFilenameToList] Class [Controller.TempFile]", ex);
                }
            }
        }

        private static string GetNormalizedPath(string Path)
        {
            {
                // Makes paths comparable: the path goes through Uri to a local path, is expanded,
                // has trailing separators trimmed and is uppercased, so C:\Temp\ and c:\temp both
                // give C:\TEMP.
                return System.IO.Path.GetFullPath(new Uri(Path).LocalPath).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar).ToUpperInvariant();
            }
        }

        /// <summary>
        /// Splits a list line into File, TimeOfDeletion and Tag. Value is passed by ref because a
        /// line without delimiters is rewritten in place to the current format, and CleanUp keeps
        /// that rewritten line.
        /// </summary>
        private static Dictionary<string, object> GetPartsOfFileEntry(ref string Value)
        {
            // Empty lines, and old-format lines whose file is gone, return null, which makes
            // CleanUp drop them.
            if (string.IsNullOrEmpty(Value)) return null;
            var returnvalue = new Dictionary<string, object> { { "File", "" }, { "TimeOfDeletion", null }, { "Tag", "" } };
            if (Value.Contains(FILE_ENTRY_DELEMITER))
            {
                var PartNo = 0;
                var Parts = Value.Split(Convert.ToChar(FILE_ENTRY_DELEMITER));

                for (var i = 0; i < Parts.Length; PartNo++, i++)
                {
                    var Part = Parts[i];

                    switch (PartNo)
                    {
                        case 0:
                            {
                                // A listed file that no longer exists yields an empty File, and
                                // CleanUp then drops the line.
                                returnvalue["File"] = File.Exists(Part) ? Part : string.Empty;
                                break;
                            }
                        case 1:
                            {
                                // A time that fails Common.IsDate becomes now, so the entry is due
                                // at once.
                                returnvalue["TimeOfDeletion"] = Part != null && Common.IsDate(Part) ? DateTime.Parse(Part) : DateTime.Now;
                                break;
                            }
                        case 2:
                            {
                                returnvalue["Tag"] = Part ?? string.Empty;
                                break;
                            }
                    }
                }
            }
            else
            {
                if (File.Exists(Value))
                {
                    // If value is not in the new format convert the value and rewrite to new format
                    returnvalue["File"] = Value;
                    // Old-format lines get a deletion time seven days ahead and a conversion tag;
                    // for example, C:\x.tmp becomes C:\x.tmp|<now+7
                    // days>|GetPartsOfFileEntry:Revive.
                    returnvalue["TimeOfDeletion"] = DateTime.Now.AddDays(7);
                    returnvalue["Tag"] = "GetPartsOfFileEntry:Revive";

                    Value = Value + FILE_ENTRY_DELEMITER + returnvalue["TimeOfDeletion"].ToString() + FILE_ENTRY_DELEMITER + returnvalue["Tag"].ToString();
                }
                else
                {
                    return null;
                }
            }

            return returnvalue;
        }

        /// <summary>
        /// Get a temporary file
        /// </summary>
        /// <param name="Extension"> The wished extension, without a dot e.g. txt</param>
        /// <param name="CreateTempDirectory">If true (default) it makes a new temp directory</param>
        /// <param name="TimeOfDeletion">Define a time of deletion. By default the file is removed at the next cleanup.</param>
        /// <param name="Tag">Define a string for what the tempfile was created. Default is [Not specified]</param>
        /// <returns>The path to the tempfile</returns>
        public static string GetTempfilename(string Extension, bool CreateTempDirectory = true, DateTime TimeOfDeletion = default, string Tag = null)
        {
            // DateTime.MinValue equals default(DateTime), so WriteFilenameToList still replaces it
            // with DateTime.Now and the file is due at the next CleanUp.
            if (TimeOfDeletion == default)
            {
                TimeOfDeletion = DateTime.MinValue;
            }

            try
            {
                // Make sure extension does'nt have a dot in it

                if (string.IsNullOrEmpty(Extension)) throw new Exception("[Extension] can not be null!!");
                // Leading dots are stripped; for example, "..txt" becomes "txt". An extension made
                // only of dots ends up empty and is rejected below.
                while (Extension.StartsWith(".") && Extension.Length > 0)
                {
                    Extension = Extension.Substring(1);
                }

                if (Extension.Length <= 0) throw new Exception("Lenght of [Extension] is zero!!");

                var TempFolder = GetTempfoldername();
                // Only a path is produced; the file itself is never created here. The folder is
                // created only when CreateTempDirectory is true, otherwise the caller must create
                // it.
                var ReturnValue = Path.Combine(TempFolder, Path.GetRandomFileName() + "." + Extension);

                if (CreateTempDirectory && !Directory.Exists(TempFolder))
                {
                    Directory.CreateDirectory(TempFolder);
                }

                // Confirms that the folder really exists after the creation attempt.
                if (CreateTempDirectory && !Directory.Exists(TempFolder))
                {
                    throw new Exception($"Could not create temp dir in function [GetTempfilename] Class [Controller.TempFile]");
                }

                // The path is recorded before the caller writes the file, so CleanUp can remove it
                // later without further action from the caller.
                WriteFilenameToList(ReturnValue, TimeOfDeletion, Tag);
                return ReturnValue;
            }
            catch (Exception ex)
            {
                throw new Exception("Error in function [GetTempfilename] Class [Controller.TempFile]", ex);
            }
        }

        /// <summary>
        /// Add a Filename for cleanup
        /// </summary>
        /// <param name="Filename"></param>
        /// <param name="TimeOfDeletion"></param>
        public static void AddFilenameToCleanupList(string Filename, DateTime TimeOfDeletion = default, string Tag = null)
        {
            // Errors while writing the list come back wrapped in the WriteFilenameToList
            // exception.
            WriteFilenameToList(Filename, TimeOfDeletion, Tag);
        }

        /// <summary>
        /// Returns false only when reading or rewriting the list throws. Failures on single files
        /// just keep their lines for a later run.
        /// </summary>
        public static bool CleanUp()
        {
            try
            {
                if (!File.Exists(TempfilePathlist))
                {
                    return true;
                }

                var retunvalLinesToKeep = new List<string>();

                using (var sr = new StreamReader(TempfilePathlist))
                {
                    while (sr.Peek() != -1)
                    {
                        var Line = sr.ReadLine();
                        var LineArray = GetPartsOfFileEntry(ref Line);

                        if (LineArray == null || string.IsNullOrEmpty(LineArray["File"].ToString()))
                            continue;

                        // Check if file has to be cleand up now
                        if (DateTime.Now < Convert.ToDateTime(LineArray["TimeOfDeletion"]))
                        {
                            retunvalLinesToKeep.Add(Line);
                            continue;
                        }

                        // Delete file if it exists
                        try
                        {
                            if (File.Exists(LineArray["File"].ToString()))
                            {
                                File.Delete(LineArray["File"].ToString());
                            }

                            // A file that survives deletion keeps its line for the next run.
                            if (File.Exists(LineArray["File"].ToString()))
                            {
                                retunvalLinesToKeep.Add(Line);
                            }

                            var DirectoryToClean = Path.GetDirectoryName(LineArray["File"].ToString());
                            if (!string.IsNullOrEmpty(DirectoryToClean) && Directory.Exists(DirectoryToClean))
                            {
                                var DirInfo = new DirectoryInfo(DirectoryToClean);
                                // Delete empty tempfolders
                                if (GetNormalizedPath(DirInfo.Parent.FullName) == GetNormalizedPath(Path.GetTempPath()) && DirInfo.GetFiles().Count() <= 0 && GetNormalizedPath(DirInfo.FullName) != GetNormalizedPath(Path.GetTempPath()))
                                { 
                                // Yes delete it
                                DirInfo.Delete();
                                }
                            }
                        }
                        catch (Exception)
                        {
                            retunvalLinesToKeep.Add(Line);
                        }
                    }
                }

                // The list is overwritten with only the kept lines, so finished and unreadable
                // entries disappear from it.
                using (var sw = new StreamWriter(TempfilePathlist, append: false))
                {
                    retunvalLinesToKeep.ForEach(lFile => sw.WriteLine(lFile));
                }

                return true;

            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
