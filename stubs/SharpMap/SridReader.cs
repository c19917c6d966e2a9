// Working replacement for SharpMap's SridReader, the one SharpMap call that KMLConversions makes.
// It reads the EPSG table SRID.csv from the program's folder, one "code;WKT" line per coordinate
// system, and builds the system with ProjNET.
using System;
using System.IO;
using ProjNet.CoordinateSystems;

namespace SharpMap
{
    public static class SridReader
    {
        /// <summary>
        /// Returns the coordinate system whose EPSG code is id, or null where the table has no
        /// such code.
        /// </summary>
        public static CoordinateSystem GetCSbyID(int id)
        {
            string table = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SRID.csv");
            foreach (string line in File.ReadLines(table))
            {
                int split = line.IndexOf(';');
                if (split > 0 && line.Substring(0, split) == id.ToString())
                    return new CoordinateSystemFactory().CreateFromWkt(line.Substring(split + 1));
            }
            return null;
        }
    }
}
