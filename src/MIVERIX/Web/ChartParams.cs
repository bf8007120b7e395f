/*
 * Turns a named chart template from an XML document into display flags for a chart renderer. The
 * constructor finds the template element by its Id and reads its Chart and ValueType attributes,
 * taking them from the parent element when one is empty. The chart type and flags then come from
 * substrings of the Chart value.
 */
using System;
using System.Xml;

namespace MIVERIX.Web
{
    public class ChartParams
    {
        public bool IsCombo;
        public bool Is3D;
        /// <summary>
        /// Starts true, but the constructor always overwrites it from the Chart attribute.
        /// </summary>
        public bool IsStacked = true;
        public bool IsInverse;
        public string SeriesType = "MultiSeries";
        public string ChartType = "Bar";
        public bool ShowValues;

        public ChartParams(XmlDocument chartTemplates, string _schartTemplate)
        {
            XmlElement xChartTemplate = LocateChartTemplate(chartTemplates, _schartTemplate, false);

            string chart = LocateChartAttribute(xChartTemplate, "Chart", false);
            string valueType = LocateChartAttribute(xChartTemplate, "ValueType", false);

            // Flags come from substring tests, so a Chart value such as "StackedBar3D" gives Is3D
            // and IsStacked true, then ChartType "Bar" with IsInverse.
            Is3D = !(chart.IndexOf("3D") == -1);
            IsStacked = !(chart.IndexOf("Stacked") == -1);
            SeriesType = valueType;

            // The first matching keyword wins. If none matches, for example when the attribute is
            // empty on both the element and its parent, ChartType keeps its default "Bar".
            if (chart.IndexOf("Pie") != -1)
            {
                ChartType = "Pie";
                ShowValues = true;
            }
            else if (chart.IndexOf("Doughnut") != -1)
            {
                ChartType = "Doughnut";
                ShowValues = true;
            }
            else if (chart.IndexOf("Pyramid") != -1)
            {
                ChartType = "Pyramid";
                ShowValues = true;
            }
            else if (chart.IndexOf("Funnel") != -1)
            {
                ChartType = "Pyramid"; // for now
                ShowValues = true;
            }
            else if (chart.IndexOf("Bar") != -1)
            {
                ChartType = "Bar";
                IsInverse = true;
            }
            else if (chart.IndexOf("Column") != -1)
            {
                ChartType = "Bar";
            }
            else if (chart.IndexOf("Area") != -1)
            {
                ChartType = "Area";
            }
            else if (chart.IndexOf("Spline") != -1)
            {
                ChartType = "Line"; // for now
            }
            else if (chart.IndexOf("Line") != -1)
            {
                ChartType = "Line";
            }

            // A comboDY value type is reported as MultiSeries with IsCombo set, and 3D is turned
            // off whatever the Chart value said.
            if (SeriesType == "comboDY")
            {
                SeriesType = "MultiSeries";
                Is3D = false;
                IsCombo = true;
            }
        }

        public static XmlElement LocateChartTemplate(XmlDocument chartTemplates, string _schartTemplate, bool digged)
        {
            // Matches any element at any depth under the ChartTemplates root whose Id equals the
            // given name, and returns null when none does.
            return (XmlElement)
                (chartTemplates.SelectSingleNode("ChartTemplates//*[@Id = \"" + _schartTemplate + "\"]"));
        }

        public static string LocateChartAttribute(XmlElement xChartTemplate, string attrib, bool digged)
        {
            string result = xChartTemplate.GetAttribute(attrib);

            // GetAttribute yields an empty string for a missing attribute. The lookup climbs at
            // most one level, because the digged flag stops a second climb and returns the
            // parent's empty value.
            if (result == string.Empty || result == null)
            {
                if (digged)
                {
                    return result;
                }

                //try parent
                return LocateChartAttribute((XmlElement)xChartTemplate.ParentNode, attrib, true);
            }
            return result;
        }
    }
}
