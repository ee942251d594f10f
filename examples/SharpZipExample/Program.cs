/*
 * Everything goes into a new GUID-named temp folder, which the finally block deletes even when a
 * step throws. The using around the FileStream closes the zip before its size is read and before
 * LoadFile opens it again, and the extracted entry is checked by reading it back.
 */
using System;
using System.IO;
using dorvitec;
using ICSharpCode.SharpZipLib.Zip;

// Zips a temp folder with a few files, lists the zip's entries, extracts one entry and prints it.
// Run with MONO_IOMAP=all: SharpZip builds paths with "\".
class Program
{
    static void Main()
    {
        string dir = Path.Combine(Path.GetTempPath(), "SharpZipExample" + Guid.NewGuid().ToString("N"));
        string src = Path.Combine(dir, "data");
        string zipFile = Path.Combine(dir, "data.zip");
        try
        {
            Directory.CreateDirectory(Path.Combine(src, "logs"));
            File.WriteAllText(Path.Combine(src, "readme.txt"), "Audit data export");
            File.WriteAllText(Path.Combine(src, "logs", "service.log"), "2026-12-15 10:00:00 service started");
            File.WriteAllText(Path.Combine(src, "logs", "server.log"), "2026-12-15 10:00:01 listening");

            using (FileStream fs = File.Create(zipFile))
                SharpZip.GetZippedMemoryStream(src, fs, null);
            Console.WriteLine("zipped " + src + " to " + zipFile + " (" + new FileInfo(zipFile).Length + " bytes)");

            using (ZipFile zip = SharpZip.LoadFile(zipFile))
                foreach (ZipEntry entry in zip)
                    Console.WriteLine("  " + entry.Name + "  " + entry.Size + " bytes");

            string target = Path.Combine(dir, "out");
            // The entry name uses a forward slash, and the next lines read the file from
            // out/logs/service.log, so they rely on the extraction keeping the entry's folder
            // below target; if it does not, ReadAllText throws.
            bool extracted = SharpZip.UnzipFileEntry(zipFile, "logs/service.log", target);
            string file = Path.Combine(target, "logs", "service.log");
            Console.WriteLine("extracted logs/service.log: " + extracted + " -> " + file);
            Console.WriteLine(File.ReadAllText(file));
        }
        finally
        {
            // Deletes the source files, the zip and the extracted copy together.
            Directory.Delete(dir, true);
        }
    }
}
