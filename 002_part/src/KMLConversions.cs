/*
 * Turns colour and coordinate values into the forms a KML writer needs. ToHex builds an
 * eight-character colour string from red, green and blue parts. Proj2WGS uses ProjNet to reproject
 * one easting/northing pair from a coordinate system, picked by EPSG code, into WGS 84. The two
 * methods share no state and can be called in any order.
 */
using System;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;
using SharpMap;


public class KMLConversions
{
    /// <summary>
    /// Builds each channel's two hex digits by hand. The result is "FF" followed by blue, green,
    /// then red, so alpha comes first and red comes last.
    /// </summary>
    public string ToHex(int r, int g, int b)
    {
        double frac_r;
        double frac_g;
        double frac_b;
        double frac_remain_r = 0;
        double frac_remain_g = 0;
        double frac_remain_b = 0;
        int dig_fin_r = 0;
        int dig_fin_g = 0;
        int dig_fin_b = 0;
        string hex_r1 = "0";
        string hex_r2 = "0";
        string hex_g1 = "0";
        string hex_g2 = "0";
        string hex_b1 = "0";
        string hex_b2 = "0";
        string hex_final = null;
        // Both operands are int, so the division truncates before the result is stored as a
        // double. For example, 200 / 16 gives 12, which is the high hex digit.
        frac_r = r / 16;
        frac_g = g / 16;
        frac_b = b / 16;
        frac_remain_r = System.Math.Floor(frac_r);
        frac_remain_g = System.Math.Floor(frac_g);
        frac_remain_b = System.Math.Floor(frac_b);
        // The remainder gives the low hex digit. For example, 200 % 16 is 8, so 200 becomes the
        // digits C and 8.
        dig_fin_r = r % 16;
        dig_fin_g = g % 16;
        dig_fin_b = b % 16;
        // Digits 0–9 are written with Convert.ToString, and 10–15 map to A–F. A value with no
        // matching branch keeps its initial "0", so each channel is expected to lie between 0 and
        // 255.
        if (frac_remain_r <= 9)
        {
            hex_r1 = System.Convert.ToString(frac_remain_r);
        }
        if (frac_remain_r >= 10)
        {
            if (frac_remain_r == 10)
            {
                hex_r1 = "A";
            }
            if (frac_remain_r == 11)
            {
                hex_r1 = "B";
            }
            if (frac_remain_r == 12)
            {
                hex_r1 = "C";
            }
            if (frac_remain_r == 13)
            {
                hex_r1 = "D";
            }
            if (frac_remain_r == 14)
            {
                hex_r1 = "E";
            }
            if (frac_remain_r == 15)
            {
                hex_r1 = "F";
            }
        }
        if (dig_fin_r <= 9)
        {
            hex_r2 = System.Convert.ToString(dig_fin_r);
        }
        if (dig_fin_r >= 10)
        {
            if (dig_fin_r == 10)
            {
                hex_r2 = "A";
            }
            if (dig_fin_r == 11)
            {
                hex_r2 = "B";
            }
            if (dig_fin_r == 12)
            {
                hex_r2 = "C";
            }
            if (dig_fin_r == 13)
            {
                hex_r2 = "D";
            }
            if (dig_fin_r == 14)
            {
                hex_r2 = "E";
            }
            if (dig_fin_r == 15)
            {
                hex_r2 = "F";
            }
        }
        if (frac_remain_g <= 9)
        {
            hex_g1 = System.Convert.ToString(frac_remain_g);
        }
        if (frac_remain_g >= 10)
        {
            if (frac_remain_g == 10)
            {
                hex_g1 = "A";
            }
            if (frac_remain_g == 11)
            {
                hex_g1 = "B";
            }
            if (frac_remain_g == 12)
            {
                hex_g1 = "C";
            }
            if (frac_remain_g == 13)
            {
                hex_g1 = "D";
            }
            if (frac_remain_g == 14)
            {
                hex_g1 = "E";
            }
            if (frac_remain_g == 15)
            {
                hex_g1 = "F";
            }
        }
        if (dig_fin_g <= 9)
        {
            hex_g2 = System.Convert.ToString(dig_fin_g);
        }
        if (dig_fin_g >= 10)
        {
            if (dig_fin_g == 10)
            {
                hex_g2 = "A";
            }
            if (dig_fin_g == 11)
            {
                hex_g2 = "B";
            }
            if (dig_fin_g == 12)
            {
                hex_g2 = "C";
            }
            if (dig_fin_g == 13)
            {
                hex_g2 = "D";
            }
            if (dig_fin_g == 14)
            {
                hex_g2 = "E";
            }
            if (dig_fin_g == 15)
            {
                hex_g2 = "F";
            }
        }
        if (frac_remain_b <= 9)
        {
            hex_b1 = System.Convert.ToString(frac_remain_b);
        }
        if (frac_remain_b >= 10)
        {
            if (frac_remain_b == 10)
            {
                hex_b1 = "A";
            }
            if (frac_remain_b == 11)
            {
                hex_b1 = "B";
            }
            if (frac_remain_b == 12)
            {
                hex_b1 = "C";
            }
            if (frac_remain_b == 13)
            {
                hex_b1 = "D";
            }
            if (frac_remain_b == 14)
            {
                hex_b1 = "E";
            }
            if (frac_remain_b == 15)
            {
                hex_b1 = "F";
            }
        }
        if (dig_fin_b <= 9)
        {
            hex_b2 = System.Convert.ToString(dig_fin_b);
        }
        if (dig_fin_b >= 10)
        {
            if (dig_fin_b == 10)
            {
                hex_b2 = "A";
            }
            if (dig_fin_b == 11)
            {
                hex_b2 = "B";
            }
            if (dig_fin_b == 12)
            {
                hex_b2 = "C";
            }
            if (dig_fin_b == 13)
            {
                hex_b2 = "D";
            }
            if (dig_fin_b == 14)
            {
                hex_b2 = "E";
            }
            if (dig_fin_b == 15)
            {
                hex_b2 = "F";
            }
        }
        // Blue, green and red are joined in that order after the fixed FF alpha. For example,
        // r=200, g=100, b=50 gives blue 32, green 64 and red C8, so the string is "FF3264C8".
        hex_final = "FF"
           + hex_b1
           + hex_b2
           + hex_g1
           + hex_g2
           + hex_r1
           + hex_r2;
        hex_final.Replace(" ", "");
        return hex_final;
    }

    /// <summary>
    /// Reprojects a single point given in the coordinate system with the EPSG code epsg. Every call
    /// rebuilds the WGS 84 system, both factories and the transformation, so each call stands alone
    /// with no cached state.
    /// </summary>
    public double[] Proj2WGS(double east, double north, int epsg)
    {
        String wgs84Wkt;
        char doublequotes = Convert.ToChar(34);
        // Assembles WGS 84 as a WKT string, with character 34 (the double quote) put around each
        // quoted name. It uses the 6378137 m semi-major axis and 298.257223563 inverse flattening,
        // and the degree unit in radians.
        wgs84Wkt = "GEOGCS["
            + doublequotes
            + "WGS 84"
            + doublequotes
            + ",DATUM["
            + doublequotes
            + "WGS_1984"
            + doublequotes
            + ",SPHEROID["
            + doublequotes
            + "WGS 84"
            + doublequotes
            + ",6378137,298.257223563,AUTHORITY["
            + doublequotes
            + "EPSG"
            + doublequotes
            + ","
            + doublequotes
            + "7030"
            + doublequotes
            + "]],TOWGS84[0,0,0,0,0,0,0],AUTHORITY["
            + doublequotes
            + "EPSG"
            + doublequotes
            + ","
            + doublequotes
            + "6326"
            + doublequotes
            + "]],PRIMEM["
            + doublequotes
            + "Greenwich"
            + doublequotes
            + ",0,AUTHORITY["
            + doublequotes
            + "EPSG"
            + doublequotes
            + ","
            + doublequotes
            + "8901"
            + doublequotes
            + "]],UNIT["
            + doublequotes
            + "degree"
            + doublequotes
            + ",0.01745329251994328,AUTHORITY["
            + doublequotes
            + "EPSG"
            + doublequotes
            + ","
            + doublequotes
            + "9122"
            + doublequotes
            + "]],AUTHORITY["
            + doublequotes
            + "EPSG"
            + doublequotes
            + ","
            + doublequotes
            + "4326"
            + doublequotes
            + "]]";
        // The source system comes from SharpMap's SridReader lookup by numeric code. The target is
        // parsed from the WKT above.
        CoordinateSystem sourceCS = SridReader.GetCSbyID(epsg);
        CoordinateSystemFactory factory = new CoordinateSystemFactory();
        CoordinateSystem wgs84CS = factory.CreateFromWkt(wgs84Wkt);
        CoordinateTransformationFactory ctfac = new CoordinateTransformationFactory();
        // The transformation runs from the source system to WGS 84, so east and north must be in
        // the source system's units and axis order.
        ICoordinateTransformation trans = ctfac.CreateFromCoordinateSystems(sourceCS, wgs84CS);
        // The array has three slots and C# zero-initialises it, so the third coordinate passed in
        // is 0.
        double[] sourcePoint = new double[3];
        sourcePoint[0] = east;
        sourcePoint[1] = north;
        // The array that MathTransform.Transform returns is handed straight back, so the order of
        // its values is whatever ProjNet gives for the target geographic system.
        return trans.MathTransform.Transform(sourcePoint);
    }
}
