// Stand-in for Aspose.Slides (paid licence: not used): the members that 009 Print_Analisys_Export calls.
// Presentation.Write saves the slides as one XML file (not a PowerPoint file), positions and sizes as the caller gave them:
//   <Presentation>
//     <Slide Number="1">
//       <Rectangle X Y Width Height ShowLines="false"><Paragraph Alignment="Center"><Portion FontHeight Bold>title</Portion></Paragraph></Rectangle>
//       <Table X Y Width Height Columns Rows>
//         <Row Index="0" Height="20"><Cell Column="0" ColSpan="2" RowSpan="1" Fill="#D3D3D3"><Paragraph ...>...</Paragraph></Cell>...</Row>
//       </Table>                                               (cells merged into another are left out)
//       <PictureFrame X Y Width Height Picture="1"/>
//     </Slide>
//     <Picture Id="1" ContentType="image/png">base64 PNG</Picture>
//   </Presentation>
// A new Presentation holds one empty slide, which the page removes.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Xml;

namespace Aspose.Slides
{
    /// <summary>No licence is read or checked: the stand-in stays unlicensed whether or not the file exists.</summary>
    public class License
    {
        /// <summary>
        /// The Aspose library throws when the licence cannot be found, but this empty body returns
        /// for any path, including null.
        /// </summary>
        public void SetLicense(string licenseFile) { }
    }

    public enum FillType { NoFill, Solid }

    public enum TextAlignment { Left, Center }

    public class Presentation
    {
        public List<Slide> Slides = new List<Slide>();
        public PictureCollection Pictures = new PictureCollection();

        public Presentation() { AddEmptySlide(); }

        public Slide AddEmptySlide()
        {
            Slide s = new Slide();
            Slides.Add(s);
            return s;
        }

        public void Write(Stream stream)
        {
            XmlWriterSettings settings = new XmlWriterSettings { Indent = true, CloseOutput = false };
            using (XmlWriter w = XmlWriter.Create(stream, settings))
            {
                w.WriteStartElement("Presentation");
                for (int i = 0; i < Slides.Count; i++)
                {
                    w.WriteStartElement("Slide");
                    w.WriteAttributeString("Number", (i + 1).ToString());
                    foreach (Shape shape in Slides[i].Shapes.Items) shape.Write(w);
                    w.WriteEndElement();
                }
                for (int i = 0; i < Pictures.Items.Count; i++)
                {
                    w.WriteStartElement("Picture");
                    w.WriteAttributeString("Id", (i + 1).ToString());
                    w.WriteAttributeString("ContentType", "image/png");
                    w.WriteString(Convert.ToBase64String(Pictures.Items[i].Png));
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
        }
    }

    public class Picture
    {
        internal byte[] Png;

        public Picture(Presentation pres, Bitmap bmp)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                bmp.Save(ms, ImageFormat.Png);
                Png = ms.ToArray();
            }
        }
    }

    public class PictureCollection
    {
        internal List<Picture> Items = new List<Picture>();

        /// <summary>Adds the picture; its id (from 1) for PictureFrame.PictureId.</summary>
        public int Add(Picture picture)
        {
            Items.Add(picture);
            return Items.Count;
        }
    }

    public class Slide
    {
        public ShapeCollection Shapes = new ShapeCollection();
    }

    public class ShapeCollection
    {
        internal List<Shape> Items = new List<Shape>();

        T Add<T>(T shape, int x, int y, int width, int height) where T : Shape
        {
            shape.X = x; shape.Y = y; shape.Width = width; shape.Height = height;
            Items.Add(shape);
            return shape;
        }

        /// <summary>
        /// borderWidth and borderColor are not stored or written, while the library draws the
        /// table's cell borders with that width and colour.
        /// </summary>
        public Table AddTable(int x, int y, int width, int height, int columns, int rows, int borderWidth, System.Drawing.Color borderColor)
        {
            return Add(new Table(columns, rows), x, y, width, height);
        }

        public PictureFrame AddPictureFrame(int pictureId, int x, int y, int width, int height)
        {
            return Add(new PictureFrame { PictureId = pictureId }, x, y, width, height);
        }

        public Rectangle AddRectangle(int x, int y, int width, int height)
        {
            return Add(new Rectangle(), x, y, width, height);
        }
    }

    public abstract class Shape
    {
        internal int X, Y, Width, Height;

        internal virtual void Write(XmlWriter w)
        {
            w.WriteStartElement(GetType().Name);
            w.WriteAttributeString("X", X.ToString());
            w.WriteAttributeString("Y", Y.ToString());
            w.WriteAttributeString("Width", Width.ToString());
            w.WriteAttributeString("Height", Height.ToString());
            WriteContent(w);
            w.WriteEndElement();
        }

        internal abstract void WriteContent(XmlWriter w);
    }

    public class PictureFrame : Shape
    {
        public int PictureId;

        internal override void WriteContent(XmlWriter w) { w.WriteAttributeString("Picture", PictureId.ToString()); }
    }

    public class LineFormat
    {
        public bool ShowLines = true;
    }

    public class Rectangle : Shape
    {
        public LineFormat LineFormat = new LineFormat();
        public TextFrame TextFrame;

        public void AddTextFrame(string text)
        {
            TextFrame = new TextFrame();
            TextFrame.Paragraphs[0].Text = text;
        }

        internal override void WriteContent(XmlWriter w)
        {
            w.WriteAttributeString("ShowLines", LineFormat.ShowLines ? "true" : "false");
            if (TextFrame != null) TextFrame.Write(w);
        }
    }

    public class Table : Shape
    {
        readonly Cell[,] cells;
        readonly int[] heights;

        internal Table(int columns, int rows)
        {
            cells = new Cell[columns, rows];
            heights = new int[rows];
            for (int c = 0; c < columns; c++)
                for (int r = 0; r < rows; r++)
                    cells[c, r] = new Cell { Column = c, Row = r };
        }

        public Cell GetCell(int column, int row) { return cells[column, row]; }

        public void SetRowHeight(int row, int height) { heights[row] = height; }

        /// <summary>Merges the rectangle of cells from first to last into first.</summary>
        public void MergeCells(Cell first, Cell last)
        {
            first.ColSpan = Math.Max(first.ColSpan, last.Column - first.Column + 1);
            first.RowSpan = Math.Max(first.RowSpan, last.Row - first.Row + 1);
            for (int c = first.Column; c < first.Column + first.ColSpan; c++)
                for (int r = first.Row; r < first.Row + first.RowSpan; r++)
                    if (cells[c, r] != first) cells[c, r].Merged = true;
        }

        internal override void WriteContent(XmlWriter w)
        {
            w.WriteAttributeString("Columns", cells.GetLength(0).ToString());
            w.WriteAttributeString("Rows", cells.GetLength(1).ToString());
            for (int r = 0; r < cells.GetLength(1); r++)
            {
                w.WriteStartElement("Row");
                w.WriteAttributeString("Index", r.ToString());
                w.WriteAttributeString("Height", heights[r].ToString());
                for (int c = 0; c < cells.GetLength(0); c++)
                    if (!cells[c, r].Merged) cells[c, r].Write(w);
                w.WriteEndElement();
            }
        }
    }

    public class FillFormat
    {
        public FillType Type;
        public System.Drawing.Color ForeColor;
    }

    public class Cell
    {
        internal int Column, Row, ColSpan = 1, RowSpan = 1;
        internal bool Merged;
        public FillFormat FillFormat = new FillFormat();
        public TextFrame TextFrame = new TextFrame();

        internal void Write(XmlWriter w)
        {
            w.WriteStartElement("Cell");
            w.WriteAttributeString("Column", Column.ToString());
            w.WriteAttributeString("ColSpan", ColSpan.ToString());
            w.WriteAttributeString("RowSpan", RowSpan.ToString());
            if (FillFormat.Type == FillType.Solid)
                w.WriteAttributeString("Fill", "#" + (FillFormat.ForeColor.ToArgb() & 0xFFFFFF).ToString("X6"));
            TextFrame.Write(w);
            w.WriteEndElement();
        }
    }

    public class TextFrame
    {
        public List<Paragraph> Paragraphs = new List<Paragraph> { new Paragraph() };
        /// <summary>
        /// These margins are never written by Write, so unlike the library they leave no mark on
        /// the text placement in the output.
        /// </summary>
        public int MarginLeft, MarginRight, MarginTop, MarginBottom;

        internal void Write(XmlWriter w)
        {
            foreach (Paragraph p in Paragraphs)
            {
                w.WriteStartElement("Paragraph");
                w.WriteAttributeString("Alignment", p.Alignment.ToString());
                foreach (Portion portion in p.Portions)
                {
                    w.WriteStartElement("Portion");
                    w.WriteAttributeString("FontHeight", portion.RawFontHeight.ToString());
                    w.WriteAttributeString("Bold", portion.RawFontBold ? "true" : "false");
                    w.WriteString(portion.Text);
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
        }
    }

    public class Paragraph
    {
        public List<Portion> Portions = new List<Portion> { new Portion() };
        public TextAlignment Alignment;

        /// <summary>The paragraph's text; setting it leaves one portion, formatted as the first one was.</summary>
        public string Text
        {
            get { return string.Concat(Portions.ConvertAll(p => p.Text)); }
            set
            {
                Portions.RemoveRange(1, Portions.Count - 1);
                Portions[0].Text = value;
            }
        }
    }

    public class Portion
    {
        internal string Text = "";
        public int RawFontHeight = 18;
        public bool RawFontBold;
        /// <summary>
        /// Write leaves this field out, so a shadow set here, which the library would render, does
        /// not appear in the output.
        /// </summary>
        public int RawFontShadow;
    }
}
