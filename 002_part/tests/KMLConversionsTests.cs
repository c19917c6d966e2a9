/*
 * Tests KMLConversions: ToHex turns red, green and blue into an opaque alpha-blue-green-red hex
 * string, and Proj2WGS projects a point by its code into longitude, then latitude.
 */
using System;
using Xunit;

public class KMLConversionsTests
{
    private readonly KMLConversions conversions = new KMLConversions();

    [Fact]
    public void ToHexGivesOpaqueAlphaBlueGreenRed()
    {
        // The values 200, 16 and 5 become C8, 10 and 05, which are written after FF in reverse
        // order.
        Assert.Equal("FF0510C8", conversions.ToHex(200, 16, 5));
    }

    [Fact]
    public void Proj2WGSTurnsUtmIntoLongitudeAndLatitude()
    {
        double[] point = conversions.Proj2WGS(500000, 4649776.22, 32610);
        Assert.Equal(-123, point[0], 6);
        Assert.Equal(42, point[1], 6);
    }

    [Fact]
    public void Proj2WGSWithACodeNotInTheTableThrows()
    {
        Assert.ThrowsAny<Exception>(() => conversions.Proj2WGS(500000, 4649776.22, 2193));
    }
}
