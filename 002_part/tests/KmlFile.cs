using System;
using System.IO;
using Xunit;

/// <summary>
/// A new KML document in a folder of its own, removed after each test.
/// </summary>
public abstract class KmlFile : IDisposable
{
    protected readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
    protected readonly string file;

    protected KmlFile()
    {
        file = Path.Combine(dir, "map.kml");
        Assert.True(new KMLOutput().CreateKML(file, "", "Search"));
    }

    public void Dispose()
    {
        Directory.Delete(dir, true);
    }
}
