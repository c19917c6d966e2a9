/*
 * Adds a guided tour to a KML file that already holds a Document; each method loads the file,
 * changes it and saves it back. CreateTour appends a gx:Tour containing a gx:Playlist named Name.
 * CreateFly and AddWait then find that playlist by the same name and append FlyTo and Wait steps,
 * which play in the order the calls were made. CleanKml edits the saved text and belongs after the
 * last step, since it rewrites the Tour namespace declaration that FindPlaylist depends on.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;

public class TourOutput
{
    public bool CreateTour(string Out, string Name)
    {
        XmlDocument oXMLDoc = new XmlDocument();
        oXMLDoc.XmlResolver = null;
        XmlElement oEl = null;
        XmlElement oELChild = null;
        XmlElement oELChild2 = null;
        // Load sits outside the try, so a missing or malformed file throws to the caller instead
        // of returning false.
        oXMLDoc.Load(Out);

        //Write tour element to kml
        try
        {
            XmlNodeList oNodeList = oXMLDoc.GetElementsByTagName("Document");

            // A file without any Document gets a message box and false, and is not saved.
            if (!(oNodeList.Count == 0))
            {
                //Gx Tour Element
                oEl = oXMLDoc.CreateElement("gx:Tour", "urn:google-kml");
                oNodeList[0].AppendChild(oEl);
                //Write name element
                oELChild = oXMLDoc.CreateElement("name");
                oELChild.InnerText = Name;
                oEl.AppendChild(oELChild);
                //Gx Playlist Element				
                oELChild2 = oXMLDoc.CreateElement("gx", "Playlist", "urn:google-kml");
                oELChild2.SetAttribute("id", Name);
                oEl.AppendChild(oELChild2);
                //Write name element
                oELChild = oXMLDoc.CreateElement("name");
                oELChild.InnerText = Name;
                oELChild2.AppendChild(oELChild);

                oXMLDoc.Save(Out);

                return true;
            }

            MessageBox.Show("This doesn't appear to be a valid KML file.", "Document", MessageBoxButtons.OK);
            return false;
        }
        catch
        {
            return false;
        }
    }


    public bool CreateFly(string Out, string Name,
                          string duration, string lon,
                          string lat, string alt, string heading,
                          string tilt, string flymode = "smooth",
                          string altMode = "absolute", string flyType = "camera",
                          string rgrlVal = "0")
    {
        // The three option checks below run before the file is loaded, so a rejected value returns
        // false and leaves the file untouched.
        XmlDocument oXMLDoc = new XmlDocument();
        oXMLDoc.XmlResolver = null;
        XmlElement oEl = null;
        XmlElement oELChild = null;
        XmlElement oELLon = null;
        XmlElement oELLat = null;
        XmlElement oELAlt = null;
        XmlElement oELHead = null;
        XmlElement oELTilt = null;
        XmlElement oELRoll = null;
        XmlElement oELAltMode = null;

        XmlNamespaceManager nsmgr;
        bool TourFly;

        //fly mode check
        if (flymode != "smooth" & flymode != "bounce")
        {
            // Convert.ToChar(34) is the double-quote character, which wraps each allowed word in
            // the message.
            MessageBox.Show("flymode must be set to either " + Convert.ToChar(34) + "smooth" + Convert.ToChar(34) + " or " + Convert.ToChar(34) + "bounce" + Convert.ToChar(34) + ".", "Variable Error", MessageBoxButtons.OK);
            return false;
        }

        //Alt Mode check
        if (altMode != "absolute" & altMode != "relative")
        {
            MessageBox.Show("altMode must be set to either " + Convert.ToChar(34) + "absolute" + Convert.ToChar(34) + " or " + Convert.ToChar(34) + "relative" + Convert.ToChar(34) + ".", "Variable Error", MessageBoxButtons.OK);
            return false;
        }

        //FlyType
        if (flyType != "camera" & flyType != "lookat")
        {
            MessageBox.Show("flyType must be set to either " + Convert.ToChar(34) + "camera" + Convert.ToChar(34) + " or " + Convert.ToChar(34) + "lookat" + Convert.ToChar(34) + ".", "Variable Error", MessageBoxButtons.OK);
            return false;
        }

        //Write Fly element to kml
        try
        {
            oXMLDoc.Load(Out);
            nsmgr = new XmlNamespaceManager(oXMLDoc.NameTable);
            nsmgr.AddNamespace("gx", "urn:google-kml");
            // If no playlist's name equals Name, FindPlaylist returns null and the AppendChild
            // below throws, ending in the message box and false.
            XmlNode oPlaylist = FindPlaylist(oXMLDoc, nsmgr, Name);
            //gx Fly Element
            oEl = oXMLDoc.CreateElement("gx", "FlyTo", "urn:google-kml");
            oPlaylist.AppendChild(oEl);

            //gx:duration element
            //Below is required to fly to a location instead of hopping to it
            oELChild = oXMLDoc.CreateElement("gx", "duration", "urn:google-kml");
            oELChild.InnerXml = duration;
            oEl.AppendChild(oELChild);

            //gx:flyToMode element
            oELChild = oXMLDoc.CreateElement("gx", "flyToMode", "urn:google-kml");
            oELChild.InnerXml = flymode;
            oEl.AppendChild(oELChild);

            //Write flyto element
            if (flyType == "camera")
                oELChild = oXMLDoc.CreateElement("Camera");
            else
                oELChild = oXMLDoc.CreateElement("LookAt");

            // Camera and LookAt are created without a namespace, like the other plain KML elements
            // here.
            oEl.AppendChild(oELChild);

            oELLon = oXMLDoc.CreateElement("longitude");
            oELLon.InnerXml = lon;
            oELChild.AppendChild(oELLon);

            oELLat = oXMLDoc.CreateElement("latitude");
            oELLat.InnerXml = lat;
            oELChild.AppendChild(oELLat);

            oELAlt = oXMLDoc.CreateElement("altitude");
            oELAlt.InnerXml = alt;
            oELChild.AppendChild(oELAlt);

            oELAltMode = oXMLDoc.CreateElement("altitudeMode");
            oELAltMode.InnerXml = altMode;
            oELChild.AppendChild(oELAltMode);

            oELHead = oXMLDoc.CreateElement("heading");
            oELHead.InnerXml = heading;
            oELChild.AppendChild(oELHead);

            oELTilt = oXMLDoc.CreateElement("tilt");
            oELTilt.InnerXml = tilt;
            oELChild.AppendChild(oELTilt);

            // The earlier check guarantees flyType is camera or lookat, so exactly one of these
            // branches sets oELRoll before it is appended: rgrlVal becomes roll for a camera and
            // range for a look-at.
            if (flyType == "camera")
            {
                oELRoll = oXMLDoc.CreateElement("roll");
                oELRoll.InnerXml = rgrlVal;
            }

            if (flyType == "lookat")
            {
                oELRoll = oXMLDoc.CreateElement("range");
                oELRoll.InnerXml = rgrlVal;
            }

            oELChild.AppendChild(oELRoll);

            oXMLDoc.Save(Out);

            TourFly = true;

        }
        catch (Exception err)
        {
            MessageBox.Show(err.Message, "KML Error", MessageBoxButtons.OK);
            TourFly = false;
        }

        return TourFly;
    }


    public bool AddWait(string dur, string Out, string name)
    {
        XmlElement oELChild = null;
        XmlElement oELChild2 = null;
        XmlDocument oXMLDoc = new XmlDocument();
        oXMLDoc.XmlResolver = null;
        try
        {
            oXMLDoc.Load(Out);
            XmlNamespaceManager nsmgr;
            nsmgr = new XmlNamespaceManager(oXMLDoc.NameTable);
            nsmgr.AddNamespace("gx", "urn:google-kml");
            //Select Elements to add element to
            XmlNode oPlaylist = FindPlaylist(oXMLDoc, nsmgr, name);

            // Like the FlyTo step, the wait is in the gx namespace.
            oELChild = oXMLDoc.CreateElement("gx:Wait", "urn:google-kml");
            // Appended after any earlier steps, so a wait falls between the FlyTo calls made
            // before and after it.
            oPlaylist.AppendChild(oELChild);
            oELChild2 = oXMLDoc.CreateElement("gx:duration", "urn:google-kml");
            oELChild.AppendChild(oELChild2);
            oELChild2.InnerXml = dur;

            oXMLDoc.Save(Out);

            return true;
        }
        catch
        {
            // Any failure, including a playlist that is not found, returns false with no message.
            return false;
        }
    }

    private static XmlNode FindPlaylist(XmlDocument doc, XmlNamespaceManager nsmgr, string name)
    {
        // Returns the first gx:Playlist in document order whose name child text equals name
        // exactly, or null. The gx prefix resolves through nsmgr, and the unprefixed "name" step
        // matches name elements in no namespace, which is how CreateTour writes them.
        foreach (XmlNode playlist in doc.SelectNodes("descendant::gx:Playlist", nsmgr))
        {
            foreach (XmlNode child in playlist.SelectNodes("name"))
            {
                if (child.InnerText == name)
                    return playlist;
            }
        }
        return null;
    }

    public void CleanKml(string Out)
    {
        // OpenOrCreate creates an empty file if none exists; nothing is then replaced and nothing
        // is written back.
        var oStream = new FileStream(Out, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
        var oWriter = new StreamWriter(oStream);
        StreamReader oSR = new StreamReader(oStream);
        string strContents = null;

        //fix up Tour element
        strContents = oSR.ReadToEnd();

        // Turns a gx prefix declaration written on a Tour start tag into a default namespace
        // declaration. The gx prefix on that tag then resolves to the gx namespace declared on an
        // enclosing element, such as the kml root from CreateKML. Every occurrence in the text is
        // replaced.
        strContents = strContents.Replace("Tour xmlns:gx", "Tour xmlns");

        oStream.Position = 0L;
        // Each replacement removes three characters, so the stream is rewound and cut to the new
        // text length before writing.
        oStream.SetLength(strContents.Length);

        oWriter.Write(strContents);
        // Flush sends the buffered text through the shared stream; closing the writer also closes
        // that stream, so the later Close has nothing left to do.
        oWriter.Flush();
        oWriter.Close();
        oStream.Close();
    }

}
