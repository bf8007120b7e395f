// Stand-in for Aspose.Pdf (paid licence: not used): the members that 009 Print_Analisys_Export calls.
// Pdf.BindXML transforms the report XML with the page's XSL into the document XML below; Save writes it as a small
// PDF 1.4: each Section starts a page (A4 unless the section says otherwise), text in Helvetica (WinAnsi; other
// characters become '?'), lines wrapped and paged, table rows as lines of equal-width cells, an Image as a JPEG
// (DCTDecode) XObject scaled to fit the page; an image that cannot be read is left out.
//   <Pdf>
//     <Section ID="Chart_1" PageWidth="595" PageHeight="842" Margin="72">   (all attributes optional, in points)
//       <Text FontSize="10" IsBold="true">a paragraph</Text>
//       <Table FontSize="8"><Row IsBold="true"><Cell>text</Cell>...</Row>...</Table>
//       <Image ID="ChartImage_1"/>                                           (the page sets ImageInfo.ImageStream)
//     </Section>
//   </Pdf>
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Xsl;

namespace Aspose.Pdf
{
    /// <summary>No licence is read or checked: the stand-in stays unlicensed whether or not the file exists.</summary>
    public class License
    {
        /// <summary>
        /// The Aspose library throws when the licence file is missing or invalid, but this empty
        /// body accepts any path, including null, without an exception.
        /// </summary>
        public void SetLicense(string licenseFile) { }
    }

    public enum SaveType { OpenInAcrobat }

    public enum ImageFileType { Bmp }

    /// <summary>
    /// This class has no members here, while the library's Color carries a colour value, so any
    /// colour given through it has no effect on the output.
    /// </summary>
    public class Color { }

    public class MarginInfo
    {
        public float Left = 72, Right = 72, Top = 72, Bottom = 72;
    }

    public class PageSetup
    {
        public float PageWidth = 595, PageHeight = 842;
        public MarginInfo Margin = new MarginInfo();
    }

    public abstract class Paragraph
    {
        internal string ID;
        internal XmlElement Source;
    }

    internal class TextParagraph : Paragraph { }

    public class ImageInfo
    {
        /// <summary>
        /// Nothing reads this field: DrawImage opens whatever System.Drawing can decode and
        /// re-encodes it as JPEG, whereas in the library the field names the format of ImageStream.
        /// </summary>
        public ImageFileType ImageFileType;
        public Stream ImageStream;
    }

    public class Image : Paragraph
    {
        public ImageInfo ImageInfo = new ImageInfo();
    }

    public class Paragraphs : List<Paragraph>
    {
        public Paragraph this[string id] { get { return Find(p => p.ID == id); } }
    }

    public class Section
    {
        internal string ID;
        public PageSetup PageInfo = new PageSetup();
        public Paragraphs Paragraphs = new Paragraphs();
    }

    public class Sections : List<Section>
    {
        public Section this[string id] { get { return Find(s => s.ID == id); } }
    }

    public class Pdf
    {
        public bool IsTruetypeFontMapCached;
        public Sections Sections = new Sections();

        public void BindXML(XmlDocument xml, string xslFile)
        {
            XslCompiledTransform xslt = new XslCompiledTransform();
            xslt.Load(xslFile);
            XmlDocument doc = new XmlDocument();
            using (XmlWriter w = doc.CreateNavigator().AppendChild())
                xslt.Transform(xml, w);
            foreach (XmlElement s in doc.SelectNodes("Pdf/Section"))
            {
                Section section = new Section { ID = s.GetAttribute("ID") };
                PageSetup ps = section.PageInfo;
                ps.PageWidth = Num(s, "PageWidth", ps.PageWidth);
                ps.PageHeight = Num(s, "PageHeight", ps.PageHeight);
                ps.Margin.Left = ps.Margin.Right = ps.Margin.Top = ps.Margin.Bottom = Num(s, "Margin", ps.Margin.Left);
                foreach (XmlElement p in s.SelectNodes("*"))
                {
                    Paragraph para = p.Name == "Image" ? (Paragraph)new Image() : new TextParagraph();
                    para.ID = p.GetAttribute("ID");
                    para.Source = p;
                    section.Paragraphs.Add(para);
                }
                Sections.Add(section);
            }
        }

        public void Save(string fileName, SaveType type, HttpResponse response)
        {
            response.ContentType = "application/pdf";
            response.AddHeader("Content-Disposition", "attachment; filename=\"" + fileName + "\"");
            Save(response.OutputStream);
        }

        public void Save(Stream stream)
        {
            new Writer().Write(this, stream);
        }

        static float Num(XmlElement e, string name, float dflt)
        {
            float v;
            return float.TryParse(e.GetAttribute(name), NumberStyles.Float, CultureInfo.InvariantCulture, out v) ? v : dflt;
        }

        /// <summary>The PDF file: objects 1 catalog, 2 page tree, 3 and 4 the fonts, then each page's objects.</summary>
        class Writer
        {
            readonly List<byte[]> objects = new List<byte[]>();
            readonly List<int> pages = new List<int>();
            StringBuilder content;
            List<int> images;
            PageSetup setup;
            float y;

            public void Write(Pdf pdf, Stream output)
            {
                objects.Add(null);
                objects.Add(null);
                Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>");
                Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>");
                foreach (Section s in pdf.Sections)
                {
                    setup = s.PageInfo;
                    NewPage();
                    foreach (Paragraph p in s.Paragraphs)
                    {
                        XmlElement e = p.Source;
                        if (p is Image) DrawImage(((Image)p).ImageInfo.ImageStream);
                        else if (e.Name == "Table")
                            foreach (XmlElement row in e.SelectNodes("Row"))
                            {
                                XmlNodeList cells = row.SelectNodes("Cell");
                                float cw = (setup.PageWidth - setup.Margin.Left - setup.Margin.Right) / Math.Max(1, cells.Count);
                                float size = Num(e, "FontSize", 8);
                                Room(size * 1.4f);
                                for (int i = 0; i < cells.Count; i++)
                                    TextAt(Fit(cells[i].InnerText, cw - 4, size), setup.Margin.Left + i * cw, size, row.GetAttribute("IsBold") == "true");
                                y -= size * 1.4f;
                            }
                        else
                        {
                            float size = Num(e, "FontSize", 10);
                            // Characters per line are estimated at half the font size each rather
                            // than measured from Helvetica's glyph widths as the library does; on
                            // A4 with 72-point margins at size 10, 451 / 5 gives 90 characters.
                            int per = (int)((setup.PageWidth - setup.Margin.Left - setup.Margin.Right) / (size * 0.5f));
                            foreach (string line in Wrap(e.InnerText, Math.Max(10, per)))
                            {
                                Room(size * 1.4f);
                                TextAt(line, setup.Margin.Left, size, e.GetAttribute("IsBold") == "true");
                                y -= size * 1.4f;
                            }
                            y -= size * 0.4f;
                        }
                    }
                    EndPage();
                }
                StringBuilder kids = new StringBuilder();
                foreach (int p in pages) kids.Append(p + " 0 R ");
                objects[0] = Latin("<< /Type /Catalog /Pages 2 0 R >>");
                objects[1] = Latin("<< /Type /Pages /Kids [" + kids + "] /Count " + pages.Count + " >>");

                MemoryStream ms = new MemoryStream();
                WriteLatin(ms, "%PDF-1.4\n");
                List<long> offsets = new List<long>();
                for (int i = 0; i < objects.Count; i++)
                {
                    offsets.Add(ms.Position);
                    WriteLatin(ms, (i + 1) + " 0 obj\n");
                    ms.Write(objects[i], 0, objects[i].Length);
                    WriteLatin(ms, "\nendobj\n");
                }
                long xref = ms.Position;
                StringBuilder sb = new StringBuilder("xref\n0 " + (objects.Count + 1) + "\n0000000000 65535 f \n");
                foreach (long o in offsets) sb.Append(o.ToString("0000000000") + " 00000 n \n");
                sb.Append("trailer\n<< /Size " + (objects.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
                WriteLatin(ms, sb.ToString());
                ms.WriteTo(output);
            }

            int Add(string dict) { objects.Add(Latin(dict)); return objects.Count; }

            void NewPage()
            {
                content = new StringBuilder();
                images = new List<int>();
                y = setup.PageHeight - setup.Margin.Top;
            }

            void EndPage()
            {
                byte[] data = Latin(content.ToString());
                objects.Add(Concat(Latin("<< /Length " + data.Length + " >>\nstream\n"), data, Latin("\nendstream")));
                int contentId = objects.Count;
                StringBuilder xobjects = new StringBuilder();
                for (int i = 0; i < images.Count; i++) xobjects.Append("/Im" + i + " " + images[i] + " 0 R ");
                pages.Add(Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + F(setup.PageWidth) + " " + F(setup.PageHeight) + "] /Contents " + contentId
                    + " 0 R /Resources << /Font << /F1 3 0 R /F2 4 0 R >> /XObject << " + xobjects + ">> >> >>"));
            }

            /// <summary>Starts a new page when less than h is left above the bottom margin.</summary>
            void Room(float h)
            {
                if (y - h < setup.Margin.Bottom) { EndPage(); NewPage(); }
            }

            void TextAt(string text, float x, float size, bool bold)
            {
                content.Append("BT /" + (bold ? "F2 " : "F1 ") + F(size) + " Tf " + F(x) + " " + F(y - size) + " Td (" + Escape(text) + ") Tj ET\n");
            }

            void DrawImage(Stream stream)
            {
                if (stream == null) return;
                byte[] jpeg;
                int w, h;
                try
                {
                    if (stream.CanSeek) stream.Position = 0;
                    using (System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(stream))
                    using (MemoryStream ms = new MemoryStream())
                    {
                        bmp.Save(ms, ImageFormat.Jpeg);
                        jpeg = ms.ToArray();
                        w = bmp.Width;
                        h = bmp.Height;
                    }
                }
                catch (Exception) { return; }
                float maxW = setup.PageWidth - setup.Margin.Left - setup.Margin.Right;
                float maxH = setup.PageHeight - setup.Margin.Top - setup.Margin.Bottom;
                float scale = Math.Min(1, Math.Min(maxW / w, maxH / h));
                // an image keeps to the paragraphs above it when at least half a page is left for it
                float left = y - setup.Margin.Bottom;
                if (h * scale > left && left >= maxH / 2) scale = left / h;
                float dw = w * scale, dh = h * scale;
                Room(dh);
                objects.Add(Concat(Latin("<< /Type /XObject /Subtype /Image /Width " + w + " /Height " + h
                    + " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " + jpeg.Length + " >>\nstream\n"), jpeg, Latin("\nendstream")));
                images.Add(objects.Count);
                content.Append("q " + F(dw) + " 0 0 " + F(dh) + " " + F(setup.Margin.Left) + " " + F(y - dh) + " cm /Im" + (images.Count - 1) + " Do Q\n");
                y -= dh + 6;
            }

            static IEnumerable<string> Wrap(string text, int per)
            {
                foreach (string para in text.Replace("\r", "").Split('\n'))
                {
                    string line = "";
                    foreach (string word in para.Split(' '))
                    {
                        if (line.Length > 0 && line.Length + 1 + word.Length > per) { yield return line; line = ""; }
                        line = line.Length == 0 ? word : line + " " + word;
                    }
                    if (line.Trim().Length > 0) yield return line;
                }
            }

            static string Fit(string s, float width, float size)
            {
                // Cell text longer than its column is cut off here, whereas the library wraps it
                // onto more lines; for a two-cell row on A4 at size 8, (225.5 - 4) / 4 keeps 55
                // characters.
                int n = Math.Max(1, (int)(width / (size * 0.5f)));
                return s.Length <= n ? s : s.Substring(0, n);
            }

            static string Escape(string s)
            {
                StringBuilder sb = new StringBuilder();
                foreach (char c in s)
                {
                    if (c == '(' || c == ')' || c == '\\') sb.Append('\\').Append(c);
                    else if (c < 32) sb.Append(' ');
                    else sb.Append(c > 255 ? '?' : c);
                }
                return sb.ToString();
            }

            static string F(float v) { return v.ToString("0.##", CultureInfo.InvariantCulture); }

            static byte[] Latin(string s) { return Encoding.GetEncoding("ISO-8859-1").GetBytes(s); }

            static void WriteLatin(Stream s, string text) { byte[] b = Latin(text); s.Write(b, 0, b.Length); }

            static byte[] Concat(params byte[][] parts)
            {
                MemoryStream ms = new MemoryStream();
                foreach (byte[] p in parts) ms.Write(p, 0, p.Length);
                return ms.ToArray();
            }
        }
    }
}

namespace Aspose.Pdf.Graphs
{
    // The page imports this namespace and uses none of its types; a namespace exists in an assembly only through a type.
    internal class Graph { }
}
