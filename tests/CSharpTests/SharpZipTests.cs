/*
 * Exercises the SharpZip helpers over SharpZipLib's ZipFile. Each test builds its archives in a
 * private temporary folder, either with MakeZip or with CreateAndLoad, and then checks listing,
 * lookup, writing, deleting and unzipping by entry name. Several lookups pass names in other
 * letter case, so the tests also show that name matching ignores case. xUnit makes a new instance
 * for every test, and Dispose removes that instance's folder and everything in it.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using dorvitec;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

public class SharpZipTests : IDisposable
{
    /// <summary>
    /// A GUID in "N" form (32 hex digits, no dashes) gives every instance its own folder, so tests
    /// never see each other's files.
    /// </summary>
    readonly string _dir = Path.Combine(Path.GetTempPath(), "sz" + Guid.NewGuid().ToString("N"));
    string P(string name) { return Path.Combine(_dir, name); }

    public SharpZipTests() { Directory.CreateDirectory(_dir); }
    public void Dispose() { Directory.Delete(_dir, true); }

    // A zip holding a.txt, sub/b.txt and the folder entry empty/ (as CreateFolderEntry makes it).
    string MakeZip()
    {
        Directory.CreateDirectory(P("src/sub"));
        File.WriteAllText(P("src/a.txt"), "alpha");
        File.WriteAllText(P("src/sub/b.txt"), "beta");
        // The stream is closed before LoadFile reopens the same file, so the two handles never
        // overlap.
        using (FileStream fs = File.Create(P("z.zip")))
            SharpZip.GetZippedMemoryStream(P("src"), fs, null);
        using (ZipFile zip = SharpZip.LoadFile(P("z.zip")))
            SharpZip.CreateFolderEntry(zip, "empty");
        return P("z.zip");
    }

    [Fact]
    public void ZipsFolderAndListsEntries()
    {
        using (ZipFile zip = SharpZip.LoadFile(MakeZip()))
        {
            // Names are sorted because entry order is not part of what is checked; paths are
            // relative to src and use forward slashes.
            Assert.Equal(new[] { "a.txt", "empty/", "sub/b.txt" }, zip.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n));
            Assert.True(SharpZip.FolderExists(zip, "empty/"));
            Assert.Equal("sub/b.txt", SharpZip.GetFolderEntries(zip, "sub/").Single().Name);
        }
        // A bare file name in upper case finds the nested entry and returns its full path, so the
        // match ignores both the folder and case.
        Assert.Equal("sub/b.txt", SharpZip.FindEntryAndReturnPath(P("z.zip"), "B.TXT"));

        // Only the files of the search pattern, and no Zip64 header (version needed 45) when it is Off.
        File.WriteAllText(P("src/c.log"), "gamma");
        using (FileStream fs = File.Create(P("t.zip")))
            SharpZip.GetZippedMemoryStream(P("src"), fs, null, "*.txt", UseZip64.Off);
        using (ZipFile zip = SharpZip.LoadFile(P("t.zip")))
            Assert.Equal(new[] { "a.txt", "sub/b.txt" }, zip.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n));
        // In the zip format, byte 4 of the first local header is the low byte of "version needed
        // to extract"; 20 here means 2.0.
        Assert.Equal(20, File.ReadAllBytes(P("t.zip"))[4]);
    }

    // ExtractEntryMemoryStream hands back a stream that can still be read.
    [Fact]
    public void AddsAndExtractsEntries()
    {
        using (ZipFile zip = SharpZip.CreateAndLoad(P("n.zip")))
        {
            SharpZip.AddEntryBytes(zip, "doc/x.txt", Encoding.UTF8.GetBytes("old"));
            SharpZip.AddEntryBytes(zip, "doc/x.txt", Encoding.UTF8.GetBytes("Grüße"));
            // Adding the same name twice replaces the entry instead of adding a second one.
            Assert.Single(zip.Cast<ZipEntry>());
            // Upper-case lookup still matches, and the non-ASCII text comes back unchanged through
            // UTF-8.
            Assert.Equal("Grüße", SharpZip.ExtractEntryString(zip, "DOC/X.TXT"));
            using (StreamReader r = SharpZip.ExtractEntryStream(zip, "doc/x.txt"))
                Assert.Equal("Grüße", r.ReadToEnd());
            MemoryStream ms = SharpZip.ExtractEntryMemoryStream(zip, SharpZip.GetEntry(zip, "doc/x.txt"));
            // The test rewinds the stream itself rather than relying on where the returned stream
            // is positioned.
            ms.Position = 0;
            Assert.Equal("Grüße", new StreamReader(ms).ReadToEnd());
            // Assert.Throws needs the exact type, so throwing a subclass of Exception would fail
            // this check.
            Assert.Throws<Exception>(() => SharpZip.ExtractEntryBytes(zip, "missing.txt"));
        }
    }

    [Fact]
    public void DeletesEntries()
    {
        using (ZipFile zip = SharpZip.LoadFile(MakeZip()))
        {
            // Deletion works both by name, in other case, and by entry object.
            SharpZip.DeleteEntry(zip, "SUB/B.TXT");
            SharpZip.DeleteEntry(zip, SharpZip.GetEntry(zip, "a.txt"));
            Assert.Equal("empty/", zip.Cast<ZipEntry>().Single().Name);
            // Only the folder entry is left, and deleting it by name is expected to throw.
            Assert.Throws<Exception>(() => SharpZip.DeleteEntry(zip, "empty/"));
        }
    }

    // A folder entry becomes a folder, not a file (with MONO_IOMAP=all it threw).
    [Fact]
    public void UnzipsFilesAndFolders()
    {
        Assert.True(SharpZip.Unzip(MakeZip(), P("out")));
        Assert.Equal("beta", File.ReadAllText(P("out/sub/b.txt")));
        Assert.True(Directory.Exists(P("out/empty")));
    }

    // UnzipFileEntry extracts one entry under a new name and lets go of the zip afterwards.
    [Fact]
    public void UnzipsOneEntryAndReleasesZip()
    {
        // The entry keeps its folder, sub, under the target folder, but the file is written as
        // c.txt.
        Assert.True(SharpZip.UnzipFileEntry(MakeZip(), "sub/b.txt", P("one"), false, "c.txt"));
        Assert.Equal("beta", File.ReadAllText(P("one/sub/c.txt")));
        // A missing entry gives false rather than an exception.
        Assert.False(SharpZip.UnzipFileEntry(P("z.zip"), "nope.txt", P("one")));
        // Opening with FileShare.None succeeds only if no handle to z.zip is still open, even
        // after the failed call above.
        using (File.Open(P("z.zip"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
    }
}
