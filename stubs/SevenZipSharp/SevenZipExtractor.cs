// Stand-in for SevenZipSharp's SevenZipExtractor (not served here): extracts zip-based archives
// (ODF documents, .aia projects) with System.IO.Compression.
using System;
using System.IO;
using System.IO.Compression;

namespace SevenZip
{
    public class SevenZipExtractor : IDisposable
    {
        private readonly ZipArchive _archive;

        public bool PreserveDirectoryStructure { get; set; } = true;

        /// <summary>Names the 7-zip library (7z.dll) the real extractor loads; zip archives need none here.</summary>
        public static void SetLibraryPath(string libraryPath)
        {
        }

        public SevenZipExtractor(string archiveFullName)
        {
            _archive = ZipFile.OpenRead(archiveFullName);
        }

        public void ExtractArchive(string directory)
        {
            string root = Path.GetFullPath(directory);
            Directory.CreateDirectory(root);
            foreach (ZipArchiveEntry entry in _archive.Entries)
            {
                string name = PreserveDirectoryStructure ? entry.FullName : entry.Name;
                string target = Path.GetFullPath(Path.Combine(root, name.Replace('\\', '/')));
                if (entry.Name == "")
                {
                    Directory.CreateDirectory(target);
                    continue;
                }
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                entry.ExtractToFile(target, true);
            }
        }

        public void Dispose()
        {
            _archive.Dispose();
        }
    }
}
