// Stand-in for the TaldetorDiscovery FileSystem library ("the FileSystem Library" of Copier.cs),
// which no package registry serves: only the members that CopyFiles calls, written from its callers.
// It reads and changes the real file system through System.IO. It is a Windows path library: it
// takes '\' and '/' between folders and hands paths back with '\'.
using System;
using System.Collections.Generic;
using System.IO;

namespace TaldetorDiscovery.win32api
{
    /// <summary>
    /// Gives the file-system calls a Windows path API over System.IO: paths are kept with '\'
    /// between folders (toWindows) and turned to the host's separator (toNative) just before each
    /// System.IO call. A WIN32_FIND_DATA reads the item's attributes, and a file's size, once, when
    /// it is made, and trims a trailing '\' unless the path is only a root. Attributes of 0 mean
    /// nothing was there, which TryGetData turns into false and Win32FindData.TryGet into null.
    /// Path finds roots by Windows rules, so GetFileName and GetDirectoryName keep a root such as
    /// "C:\", "\\server\share\" or a leading '\' whole.
    /// </summary>
    public delegate TResult Func<T, TResult>(T arg);
    public delegate void Action();
}

namespace TaldetorDiscovery
{
    public static class FileSystem
    {
        [Flags]
        public enum FileAttributes : uint
        {
            Directory = 0x10,
            Normal = 0x80,
        }

        /// <summary>
        /// The items of the folder that "folder\*" names ("." and ".." are not listed).
        /// </summary>
        public static IEnumerable<WIN32_FIND_DATA> enumerateItems(string search)
        {
            string folder = Path.GetDirectoryName(search);
            foreach (string item in Directory.GetFileSystemEntries(Path.toNative(folder)))
                yield return new WIN32_FIND_DATA(Path.Combine(folder, System.IO.Path.GetFileName(item)));
        }

        public static bool TryCreateDirectory(string path, ref Exception error)
        {
            try
            {
                Directory.CreateDirectory(Path.toNative(path));
                return true;
            }
            catch (Exception e)
            {
                error = e;
                return false;
            }
        }

        /// <summary>
        /// What the system knows of one file or folder; attributes is 0 when nothing is there.
        /// </summary>
        public struct WIN32_FIND_DATA
        {
            public static readonly WIN32_FIND_DATA Empty = new WIN32_FIND_DATA();

            public FileAttributes attributes;
            public long size;
            private string fullName;

            public WIN32_FIND_DATA(string path)
            {
                fullName = Path.toWindows(path);
                if (fullName.Length > Path.GetRootLength(fullName))
                    fullName = fullName.TrimEnd('\\');
                attributes = 0;
                size = 0;
                string native = Path.toNative(fullName);
                if (File.Exists(native))
                {
                    attributes = (FileAttributes)File.GetAttributes(native);
                    size = new FileInfo(native).Length;
                }
                else if (Directory.Exists(native))
                    attributes = (FileAttributes)File.GetAttributes(native) | FileAttributes.Directory;
            }

            public static bool TryGetData(string path, ref WIN32_FIND_DATA data)
            {
                WIN32_FIND_DATA found = new WIN32_FIND_DATA(path);
                if (found.attributes == 0)
                    return false;
                data = found;
                return true;
            }

            /// <summary>
            /// Setting it sets the file's attributes.
            /// </summary>
            public FileAttributes Attributes
            {
                get { return attributes; }
                set
                {
                    File.SetAttributes(Path.toNative(fullName), (System.IO.FileAttributes)value);
                    attributes = value;
                }
            }

            public string Name { get { return Path.GetFileName(fullName); } }
            public string FullName { get { return fullName; } }
            public DateTime CreationTime { get { return File.GetCreationTime(Path.toNative(fullName)); } }
            public DateTime LastWriteTime { get { return File.GetLastWriteTime(Path.toNative(fullName)); } }
            public DateTime LastAccessTime { get { return File.GetLastAccessTime(Path.toNative(fullName)); } }

            public void SetFileTimes(DateTime creationTime, DateTime lastWriteTime, DateTime lastAccessTime)
            {
                string native = Path.toNative(fullName);
                File.SetCreationTime(native, creationTime);
                File.SetLastAccessTime(native, lastAccessTime);
                File.SetLastWriteTime(native, lastWriteTime);
            }

            public void Delete()
            {
                File.Delete(Path.toNative(fullName));
            }
        }

        public class Win32FindData
        {
            public WIN32_FIND_DATA data;

            public Win32FindData(WIN32_FIND_DATA data)
            {
                this.data = data;
            }

            /// <summary>
            /// Null when nothing is at the path.
            /// </summary>
            public static Win32FindData TryGet(string path)
            {
                WIN32_FIND_DATA data = WIN32_FIND_DATA.Empty;
                return WIN32_FIND_DATA.TryGetData(path, ref data) ? new Win32FindData(data) : null;
            }

            public string FullName { get { return data.FullName; } }
            public bool IsDirectory { get { return (data.attributes & FileAttributes.Directory) == FileAttributes.Directory; } }
            public bool IsFile { get { return data.attributes != 0 && !IsDirectory; } }
            public long Size { get { return data.size; } }
        }

        /// <summary>
        /// Windows path rules: "C:\", "\\server\share\" and a leading '\' are roots.
        /// </summary>
        public static class Path
        {
            private static readonly char[] separators = { '\\', '/' };

            internal static string toWindows(string path)
            {
                return path.Replace('/', '\\');
            }

            internal static string toNative(string path)
            {
                return path.Replace('\\', System.IO.Path.DirectorySeparatorChar);
            }

            public static string GetFileName(string path)
            {
                return path.Substring(Math.Max(path.LastIndexOfAny(separators) + 1, GetRootLength(path)));
            }

            public static string GetDirectoryName(string path)
            {
                int root = GetRootLength(path);
                int last = path.LastIndexOfAny(separators);
                if (last < root)
                    return path.Length > root ? toWindows(path.Substring(0, root)) : null;
                return toWindows(path.Substring(0, Math.Max(last, root)));
            }

            public static int GetRootLength(string path)
            {
                if (path.Length >= 2 && path[1] == ':')
                    return path.Length >= 3 && Array.IndexOf(separators, path[2]) >= 0 ? 3 : 2;
                if (path.StartsWith("\\\\") || path.StartsWith("//"))
                {
                    // \\server\share\ : past the server and the share names.
                    int end = path.IndexOfAny(separators, 2);
                    end = end < 0 ? -1 : path.IndexOfAny(separators, end + 1);
                    return end < 0 ? path.Length : end + 1;
                }
                return path.Length > 0 && Array.IndexOf(separators, path[0]) >= 0 ? 1 : 0;
            }

            public static bool IsPathRooted(string path)
            {
                return GetRootLength(path) > 0;
            }

            public static string Combine(string path1, string path2)
            {
                if (path1.Length == 0 || IsPathRooted(path2))
                    return toWindows(path2);
                return toWindows(path1.TrimEnd(separators) + "\\" + path2);
            }

            public static char[] GetInvalidFileNameChars()
            {
                List<char> invalid = new List<char> { '"', '<', '>', '|', ':', '*', '?', '\\', '/' };
                for (char c = (char)0; c < 32; c++)
                    invalid.Add(c);
                return invalid.ToArray();
            }

            /// <summary>
            /// The form of the path that has no length limit: the full path, which needs no
            /// prefix on this system.
            /// </summary>
            public static string toLongPath(string path)
            {
                return path;
            }
        }
    }
}
