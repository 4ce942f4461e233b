// Plain stand-in for a layout document of the layout application: pages in sections on master
// pages, each page with its figures (frames). Stored as XML; numbers are internal units (1 mm = 10000).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace Stubs.MCSmart
{
    /// <summary>
    /// Keeps a layout document as XML through one shared XmlSerializer. Load returns null when
    /// deserializing throws InvalidOperationException, and SaveAs writes the file and then sets
    /// FullName to the saved path. Masterpages, Pages, Figures and PageStructure are fresh wrappers
    /// on each access, but they hold the document's own lists, so changes made through them change
    /// the document. Pages.Add ignores its after flag and inserts every new page at index
    /// afterPage, directly after that page. Body text is stored as the section name, a tab and the
    /// text: ImportText tags it with the section last set by PageStructure.Activate, and
    /// RemoveBodyText drops entries by that prefix. Activate on Page and Figure does nothing here.
    /// </summary>
    public class Document
    {
        [XmlIgnore] public string FullName { get; set; }
        [XmlIgnore] public string Name { get { return Path.GetFileName(FullName); } }
        public double PageW { get; set; }
        public double PageH { get; set; }
        public bool Toji { get; set; }
        public bool RealTimeComp { get; set; }
        public DocEnvironment Environment { get; set; } = new DocEnvironment();
        [XmlElement("MasterPage")] public List<MasterPage> MasterPageList { get; set; } = new List<MasterPage>();
        [XmlElement("Page")] public List<Page> PageList { get; set; } = new List<Page>();
        [XmlElement("BodyText")] public List<string> BodyTexts { get; set; } = new List<string>();
        [XmlElement("Script")] public List<string> Scripts { get; set; } = new List<string>();
        [XmlIgnore] public string ActiveSection { get; set; }

        [XmlIgnore] public int Count { get { return PageList.Count; } }
        [XmlIgnore] public Masterpages Masterpages { get { return new Masterpages(MasterPageList); } }
        [XmlIgnore] public Pages Pages { get { return new Pages(PageList); } }
        [XmlIgnore] public PageStructure PageStructure { get { return new PageStructure(this); } }

        static readonly XmlSerializer Serializer = new XmlSerializer(typeof(Document));

        internal static Document Load(string path)
        {
            try
            {
                using (var stream = File.OpenRead(path))
                {
                    var doc = (Document)Serializer.Deserialize(stream);
                    doc.FullName = Path.GetFullPath(path);
                    return doc;
                }
            }
            catch (InvalidOperationException)
            {
                return null;
            }
        }

        public void SaveAs(string path)
        {
            using (var stream = File.Create(path))
            {
                Serializer.Serialize(stream, this);
            }
            FullName = Path.GetFullPath(path);
        }

        // The body text of the section's pages is dropped.
        public void RemoveBodyText(string section)
        {
            BodyTexts.RemoveAll(t => t.StartsWith(section + "\t"));
        }

        // UTF-16 text becomes the body text of the active section.
        public void ImportText(string path)
        {
            BodyTexts.Add(ActiveSection + "\t" + File.ReadAllText(path, Encoding.Unicode));
        }
    }

    public class DocEnvironment
    {
        public int LineUnit { get; set; } = 2;
        public bool PointType { get; set; }
    }

    public class PageStructure
    {
        readonly Document doc;

        internal PageStructure(Document doc) { this.doc = doc; }

        public string GetMasterName(int page) { return doc.PageList[page - 1].Master; }
        public string GetSection(int page) { return doc.PageList[page - 1].Section; }
        public void Activate(string section) { doc.ActiveSection = section; }
    }

    public class MasterPage
    {
        [XmlAttribute] public string Name { get; set; }
        public bool CompDir { get; set; } = true;
        public string FontName { get; set; } = "";
        public double Top { get; set; }
        public double Bottom { get; set; }
        public double Left { get; set; }
        public double Right { get; set; }
        public bool IsMihiraki { get; set; }
    }

    // From 0, or by name.
    public class Masterpages
    {
        readonly List<MasterPage> list;

        internal Masterpages(List<MasterPage> list) { this.list = list; }

        public int Count { get { return list.Count; } }

        public MasterPage this[object key]
        {
            get { return key is string name ? list.First(m => m.Name == name) : list[Convert.ToInt32(key)]; }
        }
    }

    public class Page
    {
        [XmlAttribute] public string Section { get; set; }
        [XmlAttribute] public string Master { get; set; }
        [XmlElement("Figure")] public List<Figure> FigureList { get; set; } = new List<Figure>();
        [XmlIgnore] public Figures Figures { get { return new Figures(FigureList); } }

        public void Activate() { }
    }

    // From 1.
    public class Pages
    {
        readonly List<Page> list;

        internal Pages(List<Page> list) { this.list = list; }

        public int Count { get { return list.Count; } }
        public Page this[int n] { get { return list[n - 1]; } }

        // Adds count pages on the named master after page afterPage, in that page's section.
        public void Add(bool after, int afterPage, int count, string masterName)
        {
            string section = list[afterPage - 1].Section;
            for (int i = 0; i < count; i++)
            {
                list.Insert(afterPage, new Page { Section = section, Master = masterName });
            }
        }
    }

    // From 0.
    public class Figures
    {
        readonly List<Figure> list;

        internal Figures(List<Figure> list) { this.list = list; }

        public int Count { get { return list.Count; } }
        public Figure this[int i] { get { return list[i]; } }
        public void Remove(int i) { list.RemoveAt(i); }
    }

    // A frame. Top, Bottom, Left and Right are before rotation; Left2 and Right2 are on the page.
    public class Figure
    {
        public int FigType { get; set; } = 1;
        public int FigShape { get; set; } = 2;
        public int FigID { get; set; }
        public string FigName { get; set; } = "";
        public string Text { get; set; } = "";
        public string ImportImageFilePath { get; set; } = "";
        public double Top { get; set; }
        public double Bottom { get; set; }
        public double Left { get; set; }
        public double Right { get; set; }
        public double Left2 { get; set; }
        public double Right2 { get; set; }
        public double FigRotate { get; set; }
        public string LineID { get; set; } = "実線";
        public string LineColorID { get; set; } = "黒";
        public int LineColorShade { get; set; } = 1000;
        public double LineThick { get; set; } = 1000;
        public string PaintColor { get; set; } = "なし";
        public int PaintColorShade { get; set; } = 1000;
        public int AroundType { get; set; }
        public int TurnType { get; set; }
        public double AkiOutTop { get; set; }
        public double AkiOutBottom { get; set; }
        public double AkiOutLeft { get; set; }
        public double AkiOutRight { get; set; }
        public bool IsNotPrint { get; set; }
        public bool IsBackBody { get; set; }
        public double TopLeftR { get; set; }
        public double TopRightR { get; set; }
        public double BottomRightR { get; set; }
        public double BottomLeftR { get; set; }
        public string ArrowType { get; set; } = "";
        public string FontName { get; set; } = "";
        public bool CompDir { get; set; } = true;
        public double SizeH { get; set; } = 35000;
        public double SizeW { get; set; } = 35000;
        public double LineVal { get; set; } = 52500;
        public double TopMargin { get; set; }
        public double BottomMargin { get; set; }
        public double LeftMargin { get; set; }
        public double RightMargin { get; set; }
        public int DanNum { get; set; } = 1;
        public double DanVal { get; set; }
        public bool IsDanKeisen { get; set; }
        public string KumiMode { get; set; } = "標準";
        public bool IsTextOverflow { get; set; }
        public double Jikan { get; set; }
        public double MojiSlant { get; set; }
        public string MojiColor { get; set; } = "黒";
        public int MojiColorShade { get; set; } = 1000;
        public string DanKeisen { get; set; } = "";
        public string MojiDecorate { get; set; } = "";
        public double OffsetW { get; set; }
        public double OffsetH { get; set; }
        public int RateW { get; set; } = 1000;
        public int RateH { get; set; } = 1000;
        public double Rotate { get; set; }
        public double RotateImage { get; set; }
        public bool FitW { get; set; }
        public bool FitH { get; set; }
        public bool FlipH { get; set; }
        public bool FlipV { get; set; }
        public bool SameRateFit { get; set; }

        public void Activate() { }

        // Writes the frame's text as UTF-16LE; kind 2 is plain text.
        public bool ExportText2(int kind, string path)
        {
            File.WriteAllText(path, Text, Encoding.Unicode);
            return true;
        }
    }
}
