/*
 * Builds a KML file on disk one piece at a time. CreateKML writes the skeleton: a kml root holding
 * one Document with a name and an open flag. Every other writer method loads that file into an
 * XmlDocument, appends elements under the first Document or under a Folder, and saves it back to
 * the same path, so the file on disk is the only state the methods share. Each style call writes
 * two Style elements and a StyleMap whose bare id features cite through styleUrl, so styles come
 * before WriteFeatures. CreateKMZ packs the finished file into an archive, and failures come back
 * as false, some after a message box.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Xml;

//!!!!Call XZip.Zip assembly!!!!

public class KMLOutput
{
    //Create simple document structure
    public bool CreateKML(string Out, string KMLDescription, string name)
    {
        // Declared outside the try so the catch can still close a writer that was opened before
        // the failure.
        XmlTextWriter oXW = null;
        try
        {
            // Creates the file at Out, or overwrites it, and writes UTF-8, so anything already
            // there is replaced; this has to be the first call for a given path.
            oXW = new XmlTextWriter(Out, System.Text.Encoding.UTF8);
            oXW.WriteStartDocument();
            // The newline whitespace only lays the output out one element per line; KML readers
            // give it no meaning.
            oXW.WriteWhitespace(Environment.NewLine);
            //create KML root element
            oXW.WriteStartElement("kml");
            // Both namespace declarations are written as plain attributes of the root, while the
            // elements here and in the later methods are created without a namespace argument.
            oXW.WriteAttributeString("xmlns", "http://www.opengis.net/kml/2.2");
            oXW.WriteAttributeString("xmlns:gx", "http://www.google.com/kml/ext/2.2");
            //Write Document element to KML
            oXW.WriteWhitespace(Environment.NewLine);
            // Every other method finds this element by tag name and uses the first match, so all
            // later additions land inside this Document.
            oXW.WriteStartElement("Document");
            oXW.WriteWhitespace(Environment.NewLine);
            //Write name element
            oXW.WriteElementString("name", name);
            oXW.WriteWhitespace(Environment.NewLine);
            // open set to 1 asks KML viewers to show the Document expanded in their place list.
            oXW.WriteElementString("open", "1");
            //close the doc, kml and xml
            oXW.WriteWhitespace(Environment.NewLine);
            // The first WriteEndElement closes Document and the second closes kml;
            // WriteEndDocument then closes anything still open.
            oXW.WriteEndElement();
            oXW.WriteWhitespace(Environment.NewLine);
            oXW.WriteEndElement();
            oXW.WriteWhitespace(Environment.NewLine);
            oXW.WriteEndDocument();
            // Flush pushes buffered text to the file before Close releases it, and true is
            // returned only after both succeed.
            oXW.Flush();
            oXW.Close();

            return true;
        }
        catch
        {
            // Close releases the file even when the text left in the writer can't be written.
            try
            {
                if (oXW != null)
                    oXW.Close();
            }
            catch
            {
            }
            // A false result means the file may exist but hold only part of the skeleton.
            return false;
        }
    }
    //create point style
    public bool CreatePointStyle(string ptStyleName, string @out,
                        [Optional, DefaultParameterValue("3")] string ptHlScale,
                        [Optional, DefaultParameterValue("1.2")] string ptNormScale,
                        [Optional, DefaultParameterValue("http://maps.google.com/mapfiles/kml/shapes/cross-hairs.png")] string icon,
                        [Optional, DefaultParameterValue("http://maps.google.com/mapfiles/kml/shapes/cross-hairs.png")] string hicon,
                        [Optional, DefaultParameterValue("FFFF0000")] string ptHlColor,
                        [Optional, DefaultParameterValue("FFFFFFFF")] string ptNormColor,
                        string lblColor,
                        string lblScale)
    {
        // Reads the KML at @out, adds a highlight Style, a StyleMap and a normal Style under the
        // first Document, and saves the result back. For ptStyleName "pin" the ids become
        // "pin_HL", "pin_NORM" and "pin". Features point at "#pin", and the map sends the normal
        // and highlight states to the two styles. Any exception, such as a missing file or no
        // Document (index 0 then gives null), ends in false with the file not saved.
        try
        {
            XmlDocument oXMLDoc = new XmlDocument();
            // With the resolver cleared, Load does not fetch any external DTD or entity the file
            // might reference.
            oXMLDoc.XmlResolver = null;
            XmlElement oEl, oElIconStyle, oElLabelStyle, oElScale, oElIcon, oElHref,
                        oELMapStyle, oELMapPair, oELMapKey, oELMap, oELColor;

            // The file must already exist and be well-formed, normally from CreateKML; nothing
            // changes on disk until Save below.
            oXMLDoc.Load(@out);
            string ptHlStyleName = ptStyleName + "_HL";
            string ptNormStyleName = ptStyleName + "_NORM";

            // GetElementsByTagName matches on the qualified name, so it finds Document whether or
            // not it sits in the default KML namespace; index 0 is the first Document in document
            // order.
            XmlNodeList oDocs = oXMLDoc.GetElementsByTagName("Document");

            //Write highlight style
            oEl = oXMLDoc.CreateElement("Style");
            oEl.SetAttribute("id", ptHlStyleName);
            // Appended at the end of Document, so styles from successive calls follow each other
            // and any folders already written.
            oDocs[0].AppendChild(oEl);

            oElIconStyle = oXMLDoc.CreateElement("IconStyle");
            oElLabelStyle = oXMLDoc.CreateElement("LabelStyle");
            oEl.AppendChild(oElIconStyle);
            oEl.AppendChild(oElLabelStyle);

            oELColor = oXMLDoc.CreateElement("color");
            oElIconStyle.AppendChild(oELColor);
            // InnerXml parses the string as markup, so color and scale values must be well-formed
            // text; a stray '<' or '&' throws and the method returns false. KML reads the eight
            // hex digits of a color as alpha, blue, green and red.
            oELColor.InnerXml = ptHlColor;

            oElScale = oXMLDoc.CreateElement("scale");
            oElScale.InnerXml = ptHlScale;
            oElIconStyle.AppendChild(oElScale);

            // The label color and scale are the same in both styles, so only the icon color, scale
            // and image differ between normal and highlight.
            oELColor = oXMLDoc.CreateElement("color");
            oElLabelStyle.AppendChild(oELColor);
            oELColor.InnerXml = lblColor;

            oElScale = oXMLDoc.CreateElement("scale");
            oElScale.InnerXml = lblScale;
            oElLabelStyle.AppendChild(oElScale);
            oElIcon = oXMLDoc.CreateElement("Icon");
            // IconStyle ends up with its children in the order color, scale, Icon, and LabelStyle
            // with color, then scale.
            oElIconStyle.AppendChild(oElIcon);

            oElHref = oXMLDoc.CreateElement("href");
            // The highlight style takes hicon.
            oElHref.InnerXml = hicon;
            oElIcon.AppendChild(oElHref);

            //style map
            oELMapStyle = oXMLDoc.CreateElement("StyleMap");
            oDocs[0].AppendChild(oELMapStyle);
            // The StyleMap takes the bare ptStyleName as its id; this is the id features cite, not
            // the _HL or _NORM ids.
            oELMapStyle.SetAttribute("id", ptStyleName);

            oELMapPair = oXMLDoc.CreateElement("Pair");

            oELMapKey = oXMLDoc.CreateElement("key");
            oELMapKey.InnerXml = "normal";
            oELMap = oXMLDoc.CreateElement("styleUrl");
            // The leading '#' makes styleUrl a reference to an id inside this same file.
            oELMap.InnerXml = "#" + ptNormStyleName;
            oELMapPair.AppendChild(oELMapKey);
            oELMapPair.AppendChild(oELMap);
            oELMapStyle.AppendChild(oELMapPair);

            // A fresh Pair is created for the second entry, because appending the first Pair again
            // would move it rather than add another.
            oELMapPair = oXMLDoc.CreateElement("Pair");
            oELMapKey = oXMLDoc.CreateElement("key");
            oELMapKey.InnerXml = "highlight";
            oELMap = oXMLDoc.CreateElement("styleUrl");
            oELMap.InnerXml = "#" + ptHlStyleName;
            oELMapPair.AppendChild(oELMapKey);
            oELMapPair.AppendChild(oELMap);
            oELMapStyle.AppendChild(oELMapPair);


            //Write normal style
            oEl = oXMLDoc.CreateElement("Style");
            // The normal Style lands after the StyleMap that names it, so the order in the file is
            // highlight style, map, normal style.
            oDocs[0].AppendChild(oEl);
            oEl.SetAttribute("id", ptNormStyleName);

            oElIconStyle = oXMLDoc.CreateElement("IconStyle");
            oElLabelStyle = oXMLDoc.CreateElement("LabelStyle");
            oEl.AppendChild(oElIconStyle);
            oEl.AppendChild(oElLabelStyle);

            oELColor = oXMLDoc.CreateElement("color");
            oElIconStyle.AppendChild(oELColor);
            oELColor.InnerXml = ptNormColor;


            oElScale = oXMLDoc.CreateElement("scale");
            oElScale.InnerXml = ptNormScale;
            oElIconStyle.AppendChild(oElScale);

            oELColor = oXMLDoc.CreateElement("color");
            oElLabelStyle.AppendChild(oELColor);
            oELColor.InnerXml = lblColor;

            oElScale = oXMLDoc.CreateElement("scale");
            oElScale.InnerXml = lblScale;
            oElLabelStyle.AppendChild(oElScale);
            oElIcon = oXMLDoc.CreateElement("Icon");
            oElIconStyle.AppendChild(oElIcon);

            oElHref = oXMLDoc.CreateElement("href");
            // The normal style takes icon.
            oElHref.InnerXml = icon;
            oElIcon.AppendChild(oElHref);

            // Save rewrites the whole file at @out from the modified document.
            oXMLDoc.Save(@out);

            return true;
        }
        catch
        {
            // No message box here, so the caller only sees false.
            return false;
        }
    }
    //Create line style element
    public bool CreateLineStyle(string lnStyleName, string Out, string lnHlHex = "FFFF0000", string lnNormHex = "FF000000", string lnHlWidth = "1.3", string lnNormWidth = "1.0")
    {
        // Follows the same three-part pattern as CreatePointStyle, but each style holds only a
        // LineStyle with a width and a color. For lnStyleName "road" it writes Style "road_HL",
        // Style "road_NORM" and then StyleMap "road", so here the map comes after both styles.
        // Widths and colors are strings placed as markup without checks; the defaults pair a 1.3
        // wide highlight with a 1.0 normal line.
        try
        {
            XmlDocument oXMLDoc = new XmlDocument();
            oXMLDoc.XmlResolver = null;
            XmlElement oEl, oElLineStyle, oElLineWidth, oElHex, oElStyleMap, oElMapPair, oElMapKey, oElUrl;
            oXMLDoc.Load(Out);

            string HlName = lnStyleName + "_HL";
            string NormName = lnStyleName + "_NORM";


            XmlNodeList oDocs = oXMLDoc.GetElementsByTagName("Document");


            //Write highlight style
            oEl = oXMLDoc.CreateElement("Style");
            oEl.SetAttribute("id", HlName);
            oDocs[0].AppendChild(oEl);

            oElLineStyle = oXMLDoc.CreateElement("LineStyle");
            oEl.AppendChild(oElLineStyle);

            oElLineWidth = oXMLDoc.CreateElement("width");
            oElLineWidth.InnerXml = lnHlWidth;
            // Inside LineStyle, width is appended before color, in both styles.
            oElLineStyle.AppendChild(oElLineWidth);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = lnHlHex;
            oElLineStyle.AppendChild(oElHex);

            //Write normal style
            oEl = oXMLDoc.CreateElement("Style");
            oDocs[0].AppendChild(oEl);
            oEl.SetAttribute("id", NormName);

            oElLineStyle = oXMLDoc.CreateElement("LineStyle");
            oEl.AppendChild(oElLineStyle);

            oElLineWidth = oXMLDoc.CreateElement("width");
            oElLineWidth.InnerXml = lnNormWidth;
            oElLineStyle.AppendChild(oElLineWidth);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = lnNormHex;
            oElLineStyle.AppendChild(oElHex);

            //style map
            oElStyleMap = oXMLDoc.CreateElement("StyleMap");
            oDocs[0].AppendChild(oElStyleMap);
            // Features cite this bare id, and the two Pairs below route the normal and highlight
            // states to the _NORM and _HL styles.
            oElStyleMap.SetAttribute("id", lnStyleName);

            oElMapPair = oXMLDoc.CreateElement("Pair");

            oElMapKey = oXMLDoc.CreateElement("key");
            oElMapKey.InnerXml = "normal";
            oElUrl = oXMLDoc.CreateElement("styleUrl");
            oElUrl.InnerXml = "#" + NormName;
            oElMapPair.AppendChild(oElMapKey);
            oElMapPair.AppendChild(oElUrl);
            oElStyleMap.AppendChild(oElMapPair);

            oElMapPair = oXMLDoc.CreateElement("Pair");
            oElMapKey = oXMLDoc.CreateElement("key");
            oElMapKey.InnerXml = "highlight";
            oElUrl = oXMLDoc.CreateElement("styleUrl");
            oElUrl.InnerXml = "#" + HlName;
            oElMapPair.AppendChild(oElMapKey);
            oElMapPair.AppendChild(oElUrl);
            oElStyleMap.AppendChild(oElMapPair);

            oXMLDoc.Save(Out);

            return true;
        }
        catch
        {
            return false;
        }
    }

    //Create polygon style element
    public bool CreatePolyStyle(string plyStyleName, string Out,
                                string plyHlHex = "FF0000EE", string plyNormHex = "FFFFFFFF",
                                string plyH1LnHex = "FFEE0000", string plyNormLnHex = "FF000000",
                                string plyHlLnWidth = "1.3", string plyNormLnWidth = "1")
    {
        // Writes the polygon form of the style pair. Each Style holds a LineStyle for the outline
        // and a PolyStyle for the interior, followed by a StyleMap with the bare plyStyleName as
        // id. plyH1LnHex and plyHlLnWidth style the outline in the highlight state; plyNormLnHex
        // and plyNormLnWidth style it in the normal state.
        try
        {
            XmlDocument oXMLDoc = new XmlDocument();
            oXMLDoc.XmlResolver = null;
            XmlElement oEl, oElLineStyle, oElLineWidth, oElHex, oElStyleMap, oElMapPair,
                        oElMapKey, oElUrl, oElPolyStyle, oElFill;

            oXMLDoc.Load(Out);

            string HlName = plyStyleName + "_HL";
            string NormName = plyStyleName + "_NORM";

            XmlNodeList oDocs = oXMLDoc.GetElementsByTagName("Document");

            //Write highlight style
            oEl = oXMLDoc.CreateElement("Style");
            oEl.SetAttribute("id", HlName);
            oDocs[0].AppendChild(oEl);

            oElLineStyle = oXMLDoc.CreateElement("LineStyle");
            oEl.AppendChild(oElLineStyle);

            oElLineWidth = oXMLDoc.CreateElement("width");
            oElLineWidth.InnerXml = plyHlLnWidth;
            oElLineStyle.AppendChild(oElLineWidth);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = plyH1LnHex;
            oElLineStyle.AppendChild(oElHex);

            oElPolyStyle = oXMLDoc.CreateElement("PolyStyle");
            oEl.AppendChild(oElPolyStyle);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = plyHlHex;
            oElPolyStyle.AppendChild(oElHex);

            oElFill = oXMLDoc.CreateElement("fill");
            // fill 0 tells KML viewers not to paint the interior, so the polygon shows as the
            // outline drawn by LineStyle.
            oElFill.InnerXml = "0";
            oElPolyStyle.AppendChild(oElFill);

            //Write normal style
            oEl = oXMLDoc.CreateElement("Style");
            oDocs[0].AppendChild(oEl);
            oEl.SetAttribute("id", NormName);

            oElLineStyle = oXMLDoc.CreateElement("LineStyle");
            oEl.AppendChild(oElLineStyle);

            oElLineWidth = oXMLDoc.CreateElement("width");
            oElLineWidth.InnerXml = plyNormLnWidth;
            oElLineStyle.AppendChild(oElLineWidth);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = plyNormLnHex;
            oElLineStyle.AppendChild(oElHex);

            oElPolyStyle = oXMLDoc.CreateElement("PolyStyle");
            oEl.AppendChild(oElPolyStyle);

            oElHex = oXMLDoc.CreateElement("color");
            oElHex.InnerXml = plyNormHex;
            oElPolyStyle.AppendChild(oElHex);

            oElFill = oXMLDoc.CreateElement("fill");
            // The normal interior is left unfilled as well.
            oElFill.InnerXml = "0";
            oElPolyStyle.AppendChild(oElFill);

            //style map
            oElStyleMap = oXMLDoc.CreateElement("StyleMap");
            oDocs[0].AppendChild(oElStyleMap);
            oElStyleMap.SetAttribute("id", plyStyleName);

            oElMapPair = oXMLDoc.CreateElement("Pair");

            oElMapKey = oXMLDoc.CreateElement("key");
            oElMapKey.InnerXml = "normal";
            oElUrl = oXMLDoc.CreateElement("styleUrl");
            oElUrl.InnerXml = "#" + NormName;
            oElMapPair.AppendChild(oElMapKey);
            oElMapPair.AppendChild(oElUrl);
            oElStyleMap.AppendChild(oElMapPair);

            oElMapPair = oXMLDoc.CreateElement("Pair");
            oElMapKey = oXMLDoc.CreateElement("key");
            oElMapKey.InnerXml = "highlight";
            oElUrl = oXMLDoc.CreateElement("styleUrl");
            oElUrl.InnerXml = "#" + HlName;
            oElMapPair.AppendChild(oElMapKey);
            oElMapPair.AppendChild(oElUrl);
            oElStyleMap.AppendChild(oElMapPair);

            oXMLDoc.Save(Out);

            return true;
        }
        catch
        {
            return false;
        }
    }

    //Write folder element
    public bool CreateFolder(string fid, string Out)
    {
        // Appends a Folder directly under the first Document, using fid as both its id and its
        // displayed name, and open 0 shows it collapsed. Nothing checks for an existing folder
        // with that id, so two calls with one fid leave two folders, and FindFolder then returns
        // the first.
        XmlDocument oXMLDoc = new XmlDocument();
        oXMLDoc.XmlResolver = null;
        XmlElement oELFolder, oELName, oELOpen;

        try
        {
            oXMLDoc.Load(Out);

            XmlNodeList oDocs = oXMLDoc.GetElementsByTagName("Document");
            oELFolder = oXMLDoc.CreateElement("Folder");
            oELFolder.SetAttribute("id", fid);

            oELName = oXMLDoc.CreateElement("name");
            // InnerText escapes markup characters in fid, unlike the InnerXml used for the fixed
            // values.
            oELName.InnerText = fid;
            oELFolder.AppendChild(oELName);
            oELOpen = oXMLDoc.CreateElement("open");
            oELOpen.InnerXml = "0";
            oELFolder.AppendChild(oELOpen);
            oDocs[0].AppendChild(oELFolder);

            oXMLDoc.Save(Out);

            return true;
        }
        catch (Exception ee)
        {
            // Unlike the style methods, this shows a failure to the user before returning false.
            MessageBox.Show(ee.Message + "\n" + ee.Source);
            return false;
        }
    }

    //Write features 
    public bool WriteFeatures(string[,] Coords, string FeatureType, string Out, 
                              int NumFeatures, string name, [Optional] string fldr)
    {
        //Indicates whether another line has started or not
        string X_Coord = "0";
        // Each row of Coords is one point or vertex. Columns 0, 1 and 2 hold the coordinate
        // values, column 3 a flag, column 4 the description, column 5 the name and column 6 the
        // style id without '#'. The features go into a Folder with id name, placed inside the
        // folder with id fldr when that exists and otherwise under Document. FeatureType "Point",
        // "Line" or "Polygon" picks the geometry, and any other value writes only the folder.
        string Y_Coord = "0";
        string Z_Coord = "0";
        // LineStatus holds the column 3 flag of the last row read; -9999 marks the last vertex of
        // a line or polygon.
        int LineStatus = 0;
        int PartCounter = 0;
        string desc = null;
        string CoordString = "";
        // coord_cntr is the next row to read. It is not reset between features of one call, so
        // each line or polygon picks up where the previous one stopped.
        int coord_cntr = 0;
        bool foundFolder = false;

        XmlDocument oXMLDoc = new XmlDocument();
        oXMLDoc.XmlResolver = null;
        XmlElement oEl, oELName, oELDesc, oELPlacemark, oELPoint, oELCoord,
            oELExtrude, oELPoly, oELOuterBound, oElLinearRing, oELLine, oElcoords,
            oELStyle, oELFolder, oELOpen;
        string feat_style = null;

        XmlNode childNode = null;

        try
        {

            //Load the kml file
            oXMLDoc.Load(Out);

            XmlNodeList oDocs = oXMLDoc.GetElementsByTagName("Document");

            // An empty fldr skips the lookup. A null fldr, as when the argument is omitted, still
            // runs the lookup but matches no folder, because GetAttribute never returns null.
            if (fldr != "")
            {
                //If folder exists then we have to write points to that folder
                try
                {
                    childNode = FindFolder(oXMLDoc, fldr);
                    if (childNode != null)
                    {
                        foundFolder = true;
                    }
                }
                catch (Exception eee)
                {
                    MessageBox.Show("Error finding root folder: \n" + eee.Message + "\n" + eee.Source);
                    return false;
                }
            }

            // Looking up the target folder first lets repeated calls with the same name add
            // placemarks to one folder instead of creating a copy. The search covers the whole
            // document, so a match outside fldr is used where it stands.
            XmlNode existingFolder = FindFolder(oXMLDoc, name);
            try
            {
                if (existingFolder == null)
                {
                    //Write folder for this shapefile
                    oELFolder = oXMLDoc.CreateElement("Folder");
                    // The id doubles as the folder's displayed name, written below.
                    oELFolder.SetAttribute("id", name);
                    if (foundFolder == true)
                    {
                        childNode.AppendChild(oELFolder);
                    }
                    else
                    {
                        oDocs[0].AppendChild(oELFolder);
                    }

                    oELName = oXMLDoc.CreateElement("name");
                    oELName.InnerText = name;
                    oELFolder.AppendChild(oELName);
                    oELOpen = oXMLDoc.CreateElement("open");
                    oELOpen.InnerXml = "0";
                    oELFolder.AppendChild(oELOpen);
                }
                else
                {
                    //Folder already exists.
                    oELFolder = (XmlElement)existingFolder;
                }
            }
            catch (Exception eee)
            {
                MessageBox.Show("Error writing sub folder: \n" + eee.Message + "\n" + eee.Source);
                return false;
            }

            //******************************************************
            //Switch Feature Type
            //******************************************************

            //Write point Placemark elements to Folder
            try
            {
                // Point mode reads rows 0 to NumFeatures - 1 and writes one placemark per row,
                // ignoring column 3. Coords needs at least NumFeatures rows and 7 columns;
                // otherwise indexing throws and the catch returns false without saving.
                if (FeatureType == "Point")
                {
                    for (PartCounter = 0; PartCounter <= NumFeatures - 1; PartCounter++)
                    {
                        X_Coord = Coords[PartCounter, 0];
                        Y_Coord = Coords[PartCounter, 1];
                        Z_Coord = Coords[PartCounter, 2];
                        desc = Coords[PartCounter, 4];
                        // name is overwritten with each row's name. The folder was already chosen
                        // above, so this only changes the placemark label.
                        name = Coords[PartCounter, 5];
                        feat_style = Coords[PartCounter, 6];

                        //Create Placemark
                        oELPlacemark = oXMLDoc.CreateElement("Placemark");
                        oELFolder.AppendChild(oELPlacemark);


                        //Write name element
                        oELName = oXMLDoc.CreateElement("name");
                        oELName.InnerText = name;
                        oELPlacemark.AppendChild(oELName);

                        //Write description element
                        oELDesc = oXMLDoc.CreateElement("description");
                        // The description goes in as text, so '&' and '<' in column 4 are escaped.
                        oELDesc.InnerText = desc;
                        oELPlacemark.AppendChild(oELDesc);

                        oEl = oXMLDoc.CreateElement("visibility");
                        oEl.InnerXml = "1";
                        oELPlacemark.AppendChild(oEl);

                        //Write point style
                        oELStyle = oXMLDoc.CreateElement("styleUrl");
                        // A '#' is put in front of the style column, so that column should hold
                        // the bare StyleMap id, such as the ptStyleName given to CreatePointStyle.
                        oELStyle.InnerText = "#" + feat_style;
                        oELPlacemark.AppendChild(oELStyle);

                        //Create Point element
                        oELPoint = oXMLDoc.CreateElement("Point");
                        oELPlacemark.AppendChild(oELPoint);

                        oELExtrude = oXMLDoc.CreateElement("extrude");
                        oELExtrude.InnerXml = "1";
                        // extrude 1 with altitudeMode relativeToGround draws the point at the
                        // column 2 height above ground, with a line down to the ground.
                        oELPoint.AppendChild(oELExtrude);

                        //Write coordinates
                        oELCoord = oXMLDoc.CreateElement("coordinates");
                        // KML coordinate tuples are longitude,latitude,altitude, and this tuple is
                        // built from columns 1, 0 and 2 in that order, so column 1 supplies the
                        // value read as longitude and column 0 the latitude.
                        oELCoord.InnerXml = Y_Coord + "," + X_Coord + "," + Z_Coord;
                        oELPoint.AppendChild(oELCoord);

                        oEl = oXMLDoc.CreateElement("altitudeMode");
                        oEl.InnerXml = "relativeToGround";
                        oELPoint.AppendChild(oEl);
                    }
                }

            }
            catch (Exception Err)
            {
                MessageBox.Show("Error writing point: \n" + Err.Message + "\n" + Err.StackTrace);
                return false;
            }

            //Write Line 
            if ((FeatureType == "Line"))
            {
                // In Line mode, NumFeatures counts lines, not rows. With NumFeatures 2 and column
                // 3 values 0, 0, -9999, 0, -9999, the first LineString gets rows 0 to 2 and the
                // second gets rows 3 and 4; the flagged row's vertex is included.
                coord_cntr = 0;
                for (PartCounter = 1; PartCounter <= NumFeatures; PartCounter++)
                {
                    //do a null check
                    try
                    {
                        // Setting the flag to a value other than -9999 lets the while loop below
                        // run for this line.
                        LineStatus = 1;
                        // Name, description and style are read from row 0 for every line of the
                        // call, so all of them share one label and style.
                        desc = Coords[0, 4];
                        name = Coords[0, 5];
                        feat_style = Coords[0, 6];
                    }
                    catch (Exception err)
                    {
                        // An error here is only shown; the placemark is still written with the
                        // values left from before.
                        MessageBox.Show("Coords Null\n" + err.Message);
                    }

                    //Write new line start element
                    oELPlacemark = oXMLDoc.CreateElement("Placemark");
                    // Each line gets its own Placemark in the chosen folder, in the order its rows
                    // appear in Coords.
                    oELFolder.AppendChild(oELPlacemark);

                    //Write summary
                    try
                    {
                        oELName = oXMLDoc.CreateElement("name");
                        oELName.InnerText = name;
                        oELPlacemark.AppendChild(oELName);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Name Error: " + err.Message);
                    }

                    //Write system description
                    try
                    {
                        oELDesc = oXMLDoc.CreateElement("description");
                        oELDesc.InnerText = desc;
                        oELPlacemark.AppendChild(oELDesc);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Desc Error: " + err.Message);
                    }

                    oEl = oXMLDoc.CreateElement("visibility");
                    oEl.InnerXml = "1";
                    oELPlacemark.AppendChild(oEl);
                    //Write Style element
                    try
                    {
                        oELStyle = oXMLDoc.CreateElement("styleUrl");
                        oELStyle.InnerText = "#" + feat_style;
                        oELPlacemark.AppendChild(oELStyle);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Style Error: " + err.Message);
                    }


                    //Write LineString start element
                    oELLine = oXMLDoc.CreateElement("LineString");
                    oELPlacemark.AppendChild(oELLine);

                    oElcoords = oXMLDoc.CreateElement("coordinates");
                    oELLine.AppendChild(oElcoords);

                    //Add coordinates
                    try
                    {
                        // If no -9999 flag is reached before the table ends, or a flag is not a
                        // number, the catch reports it and returns false without saving.
                        while (LineStatus != -9999)
                        {
                            X_Coord = Coords[coord_cntr, 0];
                            Y_Coord = Coords[coord_cntr, 1];
                            Z_Coord = Coords[coord_cntr, 2];
                            //get the beginning of next line
                            LineStatus = Convert.ToInt32(Coords[coord_cntr, 3]);

                            //write coordinates
                            CoordString = CoordString + Y_Coord + "," + X_Coord + "," + Z_Coord + " ";
                            coord_cntr++;

                        }
                        // InnerXml parses the tuple string, so the coordinate columns must not
                        // contain markup characters.
                        oElcoords.InnerXml = CoordString;
                        // Cleared so the next line does not repeat this line's vertices.
                        CoordString = "";
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Add coordinates Error: " + err.Message);
                        return false;
                    }
                }
            }

            //Write Polygon 
            if ((FeatureType == "Polygon"))
            {
                // Polygon mode uses up rows the same way as lines, one flagged run per polygon,
                // and writes each run as the outer ring only; no inner boundary is written.
                coord_cntr = 0;
                for (PartCounter = 1; PartCounter <= NumFeatures; PartCounter++)
                {
                    LineStatus = 1;
                    desc = Coords[0, 4];
                    name = Coords[0, 5];
                    feat_style = Coords[0, 6];

                    //Write start of Placemark
                    oELPlacemark = oXMLDoc.CreateElement("Placemark");
                    oELFolder.AppendChild(oELPlacemark);

                    //Write summary and system description
                    try
                    {
                        oELName = oXMLDoc.CreateElement("name");
                        oELName.InnerText = name;
                        oELPlacemark.AppendChild(oELName);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Name Error: " + err.Message);
                    }

                    try
                    {
                        oELDesc = oXMLDoc.CreateElement("description");
                        oELDesc.InnerText = desc;
                        oELPlacemark.AppendChild(oELDesc);
                    }
                    catch (Exception err)
                    {
                        MessageBox.Show("Desc Error: " + err.Message);
                    }
                    oEl = oXMLDoc.CreateElement("visibility");
                    oEl.InnerXml = "1";
                    oELPlacemark.AppendChild(oEl);
                    //Write Style
                    oELStyle = oXMLDoc.CreateElement("styleUrl");
                    oELStyle.InnerText = "#" + feat_style;
                    oELPlacemark.AppendChild(oELStyle);


                    //Write start of Polygon
                    oELPoly = oXMLDoc.CreateElement("Polygon");
                    oELPlacemark.AppendChild(oELPoly);

                    //Write outer boundary element
                    oELOuterBound = oXMLDoc.CreateElement("outerBoundaryIs");
                    // The ring sits in outerBoundaryIs, which KML reads as the polygon's outside
                    // edge.
                    oELPoly.AppendChild(oELOuterBound);

                    //Write linear ring element
                    oElLinearRing = oXMLDoc.CreateElement("LinearRing");
                    oELOuterBound.AppendChild(oElLinearRing);

                    oElcoords = oXMLDoc.CreateElement("coordinates");
                    oElLinearRing.AppendChild(oElcoords);

                    //Add coordinates
                    while (LineStatus != -9999)
                    {
                        X_Coord = Coords[coord_cntr, 0];
                        Y_Coord = Coords[coord_cntr, 1];
                        Z_Coord = Coords[coord_cntr, 2];
                        //get the beginning of next line
                        LineStatus = Convert.ToInt32(Coords[coord_cntr, 3]);

                        //write coordinates
                        CoordString = CoordString + Y_Coord + "," + X_Coord + "," + Z_Coord + " ";

                        //Move to next coordinate
                        coord_cntr++;
                    }

                    //InnerXML the coordinates
                    oElcoords.InnerXml = CoordString;
                    // Cleared so the next polygon's ring starts empty.
                    CoordString = "";
                }
            }

            //Save As KML
            oXMLDoc.Save(Out);
            // Every false return comes before the save, so a failed call leaves the file on disk
            // as it was. Errors that the Line branch's local catches only display still end in a
            // saved file.
            return true;
        }
        catch (Exception E)
        {
            MessageBox.Show(E.Message + "\n" + E.Source);
            return false;
        }
    }

    /// <summary>
    /// Searches the whole document in order and returns the first Folder element with the given id,
    /// or null. The unprefixed XPath name matches Folder elements in no namespace, which is what
    /// CreateElement("Folder") in this class produces.
    /// </summary>
    private static XmlNode FindFolder(XmlDocument doc, string id)
    {
        foreach (XmlNode node in doc.SelectNodes("//Folder"))
        {
            XmlElement folder = node as XmlElement;
            // The as-cast skips nodes that are not elements before the id is compared.
            if (folder != null && folder.GetAttribute("id") == id)
                return folder;
        }
        return null;
    }

    //KMZ File creation
    public bool CreateKMZ(string infile, string outfile)
    {
        //We're just going to pack *.kml into 
        if (Path.GetExtension(infile).ToLower() != ".kml")
        {
            MessageBox.Show("Input file must be KML file.", "File Error", MessageBoxButtons.OK);
            return false;
        }

        // Both checks compare lower-cased extensions, so names such as "Map.KML" and "out.KMZ"
        // pass; the files are not opened before zipping.
        if (Path.GetExtension(outfile).ToLower() != ".kmz")
        {
            MessageBox.Show("Output file must be KMZ file.", "File Error", MessageBoxButtons.OK);
            return false;
        }

        //fn: Zip(string SourcePathAndFileName, string DestinationPathAndFileName, 
        //bool ConvertCRLFOnTextFiles, string TopLevelPathToRemove, short Compression)
        XZip.Zip zipfile = new XZip.ZipClass();
        zipfile.Pack(infile, outfile, true, "", 5);

        //Rename kml back to "doc" so it can be opened without extraction
        zipfile.Move(infile, "doc.kml", outfile);
        return true;
    }



}
