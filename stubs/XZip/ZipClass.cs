// Working replacement for the XZip zip component, which is COM and can't be had here. It has only
// the two calls that KMLOutput.CreateKMZ makes, built on System.IO.Compression. Line endings are
// left as they are: convertCrlf is not acted on, and every entry is stored under the file's own
// name, so topLevelPathToRemove is not needed.
using System.IO;
using System.IO.Compression;

namespace XZip
{
    public interface Zip
    {
        void Pack(string source, string archive, bool convertCrlf, string topLevelPathToRemove, short compression);
        void Move(string from, string to, string archive);
    }

    public class ZipClass : Zip
    {
        /// <summary>
        /// Adds source to the archive under its own file name, creating the archive where it is
        /// missing and replacing an entry of the same name. Compression 0 stores the file.
        /// </summary>
        public void Pack(string source, string archive, bool convertCrlf, string topLevelPathToRemove, short compression)
        {
            string entryName = Path.GetFileName(source);
            using (ZipArchive zip = ZipFile.Open(archive, ZipArchiveMode.Update))
            {
                ZipArchiveEntry old = zip.GetEntry(entryName);
                if (old != null)
                    old.Delete();
                zip.CreateEntryFromFile(source, entryName,
                    compression == 0 ? CompressionLevel.NoCompression : CompressionLevel.Optimal);
            }
        }

        /// <summary>
        /// Renames the entry that holds the file from to the name to, replacing an entry of that
        /// name.
        /// </summary>
        public void Move(string from, string to, string archive)
        {
            using (ZipArchive zip = ZipFile.Open(archive, ZipArchiveMode.Update))
            {
                ZipArchiveEntry source = zip.GetEntry(Path.GetFileName(from));
                ZipArchiveEntry old = zip.GetEntry(to);
                if (old != null)
                    old.Delete();
                ZipArchiveEntry target = zip.CreateEntry(to);
                using (Stream input = source.Open())
                using (Stream output = target.Open())
                    input.CopyTo(output);
                source.Delete();
            }
        }
    }
}
