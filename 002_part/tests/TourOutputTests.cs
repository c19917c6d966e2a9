/*
 * Tests TourOutput on the fresh map.kml that KmlFile builds for each test. A tour is made first,
 * then fly and wait steps are added to it by name, and CleanKml runs before the file is read back.
 * Failures show up either as a false result or as a thrown IOException.
 */
using System.IO;
using System.Linq;
using System.Xml;
using Xunit;

public class TourOutputTests : KmlFile
{
    private readonly TourOutput tour = new TourOutput();

    [Fact]
    public void ATourFliesByCameraAndLookAtThenWaitsAndReadsBackAfterCleanKml()
    {
        Assert.True(tour.CreateTour(file, "Sweep"));
        // With flight mode, altitude mode and view type left out, the test expects the defaults
        // smooth, absolute and Camera.
        Assert.True(tour.CreateFly(file, "Sweep", "3", "-122", "45", "1000", "0", "45"));
        Assert.True(tour.CreateFly(file, "Sweep", "4", "-123", "46", "900", "90", "30", "bounce", "relative", "lookat", "500"));
        Assert.True(tour.AddWait("2", file, "Sweep"));
        tour.CleanKml(file);

        // This checks the raw text after CleanKml, where the Tour element carries the
        // urn:google-kml namespace.
        Assert.Contains("<gx:Tour xmlns=\"urn:google-kml\">", File.ReadAllText(file));
        XmlDocument doc = new XmlDocument();
        doc.Load(file);
        XmlNode playlist = doc.GetElementsByTagName("gx:Playlist")[0];
        Assert.Equal("Sweep", ((XmlElement)playlist).GetAttribute("id"));
        Assert.Equal("Sweep", playlist.ParentNode["name"].InnerText);
        XmlNode[] steps = playlist.ChildNodes.Cast<XmlNode>().ToArray();
        // The playlist starts with a name element, and the steps follow in the order they were
        // added.
        Assert.Equal(new[] { "name", "gx:FlyTo", "gx:FlyTo", "gx:Wait" }, steps.Select(s => s.Name));
        // Each FlyTo holds its duration, then its mode, then its view element.
        Assert.Equal(new[] { "gx:duration", "gx:flyToMode", "Camera" }, steps[1].ChildNodes.Cast<XmlNode>().Select(s => s.Name));
        Assert.Equal("smooth", steps[1].ChildNodes[1].InnerText);
        Assert.Equal("absolute", steps[1]["Camera"]["altitudeMode"].InnerText);
        Assert.Equal("0", steps[1]["Camera"]["roll"].InnerText);
        Assert.Equal("bounce", steps[2].ChildNodes[1].InnerText);
        Assert.Equal("relative", steps[2]["LookAt"]["altitudeMode"].InnerText);
        Assert.Equal("500", steps[2]["LookAt"]["range"].InnerText);
        Assert.Equal("gx:duration", steps[3].FirstChild.Name);
        Assert.Equal("2", steps[3].InnerText);
    }

    [Fact]
    public void AddWaitForAnUnknownTourGivesFalseAndLeavesTheFile()
    {
        tour.CreateTour(file, "Sweep");
        string before = File.ReadAllText(file);
        // An id that matches no playlist gives false, and the file text stays byte for byte the
        // same.
        Assert.False(tour.AddWait("2", file, "nope"));
        Assert.Equal(before, File.ReadAllText(file));
    }

    [Fact]
    public void CreateTourOnAMissingFileThrows()
    {
        // Unlike CreateKML, a missing file here throws an IOException or a type derived from it
        // instead of returning false.
        Assert.ThrowsAny<IOException>(() => tour.CreateTour(Path.Combine(dir, "none.kml"), "Sweep"));
    }
}
