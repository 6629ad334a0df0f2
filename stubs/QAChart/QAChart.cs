// Stand-in for the QAChart charting engine, a renderer that is not part of this project.
// It keeps what MIMENO's QACharacteristic.PopulateChart and the web service's SPC method hand it
// (regions, subgroups, items, options), lists them as XML, gives simple statistics, and writes a
// blank JPEG. It draws no chart.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Xml.Linq;

namespace QAChart
{
    public enum ChartType { CHART_XBARS = 0 }
    public enum CurveType { ctNone = 0, ctLinear = 1, ctPolynomial = 2 }
    public enum ControlLimitSource { ControlLimitSourceCalculated = 0, ControlLimitSourceRegion = 1 }

    public class Item
    {
        public double Value;
        public string Text;
        public int ID;
        public System.DateTime Date;
    }

    public class SubGroup
    {
        public List<Item> ItemList = new List<Item>();
        public System.DateTime dteDate;
        public string DateTime;
        public int ID;
        public string strAC, strCA;
        public Item AddItem() { var itm = new Item(); ItemList.Add(itm); return itm; }
        public Item AddItemString(string strText) { var itm = AddItem(); itm.Text = strText; return itm; }
    }

    public class AnalysisOptions
    {
        public CurveType eCurveType;
        public int CurveFitType;
        public double dUSL, dLSL, dTarget, dFixedUCL, dFixedLCL;
        public ControlLimitSource ControlLimits;
    }

    public class GlobalOptions
    {
        public bool bShowUSL, bShowLSL, bShowTarget, ShowStats;
        public int ColorBackground, ColorHistogram, xAxisLabelSource1;
    }

    public class Region
    {
        private readonly List<SubGroup> mSubGroups = new List<SubGroup>();
        private readonly AnalysisOptions mAO = new AnalysisOptions();
        public AnalysisOptions AnalysisOptions() { return mAO; }
        public SubGroup AddSubGroup() { var sg = new SubGroup(); mSubGroups.Add(sg); return sg; }
        public long SubGroupCount() { return mSubGroups.Count; }
        // Subgroups are numbered from 1, as the web service's GetGroup counts them.
        public SubGroup SubGroups(long lIndex) { return mSubGroups[(int)lIndex - 1]; }
        internal IEnumerable<SubGroup> All { get { return mSubGroups; } }
    }

    public class StringItem { public string Value; }

    public class StringTable
    {
        private readonly Dictionary<long, StringItem> mItems = new Dictionary<long, StringItem>();
        public StringItem Items(long lIndex)
        {
            StringItem itm;
            if (!mItems.TryGetValue(lIndex, out itm)) mItems[lIndex] = itm = new StringItem();
            return itm;
        }
    }

    public class Zone { public double Width, Height; }

    public class JPEG
    {
        public int Width, Height, Quality;
        public string Filename;
        public void CreateFile()
        {
            using (var bmp = new Bitmap(Width, Height))
            {
                using (var g = Graphics.FromImage(bmp)) g.Clear(Color.White);
                bmp.Save(Filename, ImageFormat.Jpeg);
            }
        }
    }

    public class Chart
    {
        private readonly List<Region> mRegions = new List<Region> { new Region() };
        private readonly Dictionary<int, StringTable> mStringTables = new Dictionary<int, StringTable>();
        private readonly Dictionary<int, Zone> mZones = new Dictionary<int, Zone>();
        private readonly GlobalOptions mOptions = new GlobalOptions();
        private readonly JPEG mJPEG = new JPEG();

        public int CT;
        public ChartType ChartType;
        public int BackColor;
        public AnalysisOptions AO { get { return mRegions[0].AnalysisOptions(); } }
        public GlobalOptions Options { get { return mOptions; } }
        public GlobalOptions GlobalOptions() { return mOptions; }
        public JPEG JPEG() { return mJPEG; }

        public Region AddRegion() { var r = new Region(); mRegions.Add(r); return r; }
        public Region Regions(int nIndex) { return mRegions[nIndex]; }

        public StringTable StringTables(int nIndex)
        {
            StringTable st;
            if (!mStringTables.TryGetValue(nIndex, out st)) mStringTables[nIndex] = st = new StringTable();
            return st;
        }

        public Zone Zones(int nIndex)
        {
            Zone z;
            if (!mZones.TryGetValue(nIndex, out z)) mZones[nIndex] = z = new Zone();
            return z;
        }

        public bool Recalculate() { return true; }

        private IEnumerable<Item> Items() { return mRegions.SelectMany(r => r.All).SelectMany(sg => sg.ItemList); }

        public XDocument GetXML()
        {
            return new XDocument(new XElement("Chart",
                mRegions.Select(r => new XElement("Region",
                    r.All.Select(sg => new XElement("SubGroup", new XAttribute("ID", sg.ID),
                        sg.ItemList.Select(itm => new XElement("Item", new XAttribute("ID", itm.ID), itm.Text ?? itm.Value.ToString()))))))));
        }

        public XDocument GetStatList()
        {
            var values = Items().Select(itm => itm.Value).ToList();
            return new XDocument(new XElement("Stats",
                new XElement("Count", values.Count),
                new XElement("Mean", values.Count > 0 ? values.Average() : 0),
                new XElement("Minimum", values.Count > 0 ? values.Min() : 0),
                new XElement("Maximum", values.Count > 0 ? values.Max() : 0)));
        }
    }
}
