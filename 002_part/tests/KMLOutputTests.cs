/*
 * Tests KMLOutput against the fresh map.kml that KmlFile builds for each test with the document
 * name "Search". Each test calls one or more writers on the file, reloads it with Read and checks
 * elements by tag, id order and inner text. Rows builds the string table of features that
 * WriteFeatures takes.
 */
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml;
using Xunit;

public class KMLOutputTests : KmlFile
{
    private readonly KMLOutput kml = new KMLOutput();

    private XmlDocument Read()
    {
        XmlDocument doc = new XmlDocument();
        // The file field comes from KmlFile, so each load sees what the earlier calls in the same
        // test wrote.
        doc.Load(file);
        return doc;
    }

    private static string[] Ids(XmlDocument doc, string tag)
    {
        // GetElementsByTagName returns elements in document order, so comparing the arrays also
        // checks where each element was placed.
        return doc.GetElementsByTagName(tag).Cast<XmlElement>().Select(e => e.GetAttribute("id")).ToArray();
    }

    private static string[,] Rows(params int[] flags)
    {
        // Row i holds 45+i in column 0 and -122-i in column 1, with altitude 0, the flag, a
        // description, a name and a style id. The ampersand in the description checks that the
        // text reads back exactly as it was given.
        string[,] rows = new string[flags.Length, 7];
        for (int i = 0; i < flags.Length; i++)
        {
            rows[i, 0] = (45 + i).ToString();
            rows[i, 1] = (-122 - i).ToString();
            rows[i, 2] = "0";
            rows[i, 3] = flags[i].ToString();
            rows[i, 4] = "Trail & road " + i;
            rows[i, 5] = "name " + i;
            rows[i, 6] = "st";
        }
        return rows;
    }

    [Fact]
    public void CreateKMLWritesANamedDocument()
    {
        XmlNode document = Read().GetElementsByTagName("Document")[0];
        Assert.Equal("Search", document["name"].InnerText);
        Assert.Equal("1", document["open"].InnerText);
    }

    [Fact]
    public void CreateKMLIntoAMissingFolderGivesFalse()
    {
        // When the folder is missing, CreateKML reports failure by returning false rather than by
        // throwing.
        Assert.False(kml.CreateKML(Path.Combine(dir, "none", "map.kml"), "", "Search"));
    }

    [Fact]
    public void StyleCallsWriteHighlightAndNormalStylesAndTheirStyleMap()
    {
        Assert.True(kml.CreatePointStyle("pt", file, lblColor: "FFFFFFFF", lblScale: "1"));
        Assert.True(kml.CreateLineStyle("ln", file));
        Assert.True(kml.CreatePolyStyle("ply", file));
        XmlDocument doc = Read();
        // Each style call writes its highlight Style before its normal one and then adds a
        // StyleMap whose id is the bare name.
        Assert.Equal(new[] { "pt_HL", "pt_NORM", "ln_HL", "ln_NORM", "ply_HL", "ply_NORM" }, Ids(doc, "Style"));
        Assert.Equal(new[] { "pt", "ln", "ply" }, Ids(doc, "StyleMap"));
        XmlNode map = doc.GetElementsByTagName("StyleMap")[1];
        // InnerText joins a Pair's key to its styleUrl, so "normal#ln_NORM" is the key normal
        // followed by #ln_NORM. The normal pair comes first.
        Assert.Equal("normal#ln_NORM", map.ChildNodes[0].InnerText);
        Assert.Equal("highlight#ln_HL", map.ChildNodes[1].InnerText);
    }

    [Fact]
    public void StyleCallsOnAFileWithNoDocumentGiveFalse()
    {
        // The file is replaced with a bare kml root that holds no Document element.
        File.WriteAllText(file, "<kml/>");
        Assert.False(kml.CreatePointStyle("pt", file, lblColor: "FFFFFFFF", lblScale: "1"));
        Assert.False(kml.CreateLineStyle("ln", file));
        Assert.False(kml.CreatePolyStyle("ply", file));
        // The text is unchanged, so the failed calls wrote nothing.
        Assert.Equal("<kml/>", File.ReadAllText(file));
    }

    [Fact]
    public void CreateFolderTakesFidAsIdAndName()
    {
        Assert.True(kml.CreateFolder("Teams", file));
        XmlElement folder = (XmlElement)Read().GetElementsByTagName("Folder")[0];
        Assert.Equal("Teams", folder.GetAttribute("id"));
        Assert.Equal("Teams", folder["name"].InnerText);
    }

    [Fact]
    public void PointsGoInAFolderNestedInFldrThatIsReusedByName()
    {
        // In each call here the fourth argument equals the number of rows. The second call finds
        // Teams by its name and adds to it, so one folder ends up with all three placemarks.
        kml.CreateFolder("Survey", file);
        Assert.True(kml.WriteFeatures(Rows(0, 0), "Point", file, 2, "Teams", "Survey"));
        Assert.True(kml.WriteFeatures(Rows(0), "Point", file, 1, "Teams", "Survey"));
        XmlDocument doc = Read();
        // Survey is listed first because it encloses Teams.
        Assert.Equal(new[] { "Survey", "Teams" }, Ids(doc, "Folder"));
        XmlNode teams = doc.GetElementsByTagName("Folder")[1];
        Assert.Equal("Survey", ((XmlElement)teams.ParentNode).GetAttribute("id"));
        XmlElement[] placemarks = teams.ChildNodes.OfType<XmlElement>().Where(e => e.Name == "Placemark").ToArray();
        Assert.Equal(3, placemarks.Length);
        Assert.Equal("name 1", placemarks[1]["name"].InnerText);
        Assert.Equal("Trail & road 1", placemarks[1]["description"].InnerText);
        Assert.Equal("#st", placemarks[1]["styleUrl"].InnerText);
        // Row 1 holds 46 and -123, and the coordinates are written as column 1, then column 0,
        // then column 2.
        Assert.Equal("-123,46,0", placemarks[1]["Point"]["coordinates"].InnerText);
    }

    [Theory]
    [InlineData("Line")]
    [InlineData("Polygon")]
    public void LinesAndPolygonsEndEachFeatureAtMinus9999(string type)
    {
        // A row flagged -9999 is the last point of its feature. Rows 0 to 2 form the first feature
        // and rows 3 to 4 the second, and each point is followed by a space. With no outer folder
        // given, Routes goes directly under Document.
        Assert.True(kml.WriteFeatures(Rows(0, 0, -9999, 0, -9999), type, file, 2, "Routes"));
        XmlDocument doc = Read();
        Assert.Equal("Document", doc.GetElementsByTagName("Folder")[0].ParentNode.Name);
        Assert.Equal(new[] { "-122,45,0 -123,46,0 -124,47,0 ", "-125,48,0 -126,49,0 " },
            doc.GetElementsByTagName("coordinates").Cast<XmlNode>().Select(c => c.InnerText));
        Assert.All(doc.GetElementsByTagName("Placemark").Cast<XmlNode>(), p =>
        {
            // The test expects both placemarks to take the name and description of row 0,
            // including the feature that starts at row 3.
            Assert.Equal("name 0", p["name"].InnerText);
            Assert.Equal("Trail & road 0", p["description"].InnerText);
        });
    }

    [Fact]
    public void CreateKMZPacksTheKmlAsDocKml()
    {
        string kmz = Path.Combine(dir, "map.kmz");
        Assert.True(kml.CreateKMZ(file, kmz));
        using (ZipArchive zip = ZipFile.OpenRead(kmz))
        {
            // The KMZ holds a single entry, named doc.kml, whose text matches the KML file
            // exactly.
            Assert.Equal("doc.kml", zip.Entries.Single().FullName);
            using (StreamReader reader = new StreamReader(zip.Entries[0].Open()))
                Assert.Equal(File.ReadAllText(file), reader.ReadToEnd());
        }
    }
}
