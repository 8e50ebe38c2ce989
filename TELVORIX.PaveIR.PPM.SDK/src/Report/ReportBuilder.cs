/*
 * Collects report content in a ReportDataFS. Instance methods append text labels and module
 * elements to its item list. Static helpers build image and text elements, add data series to
 * charts and cut charts along x into fixed-length segments. addLogFileData fills the standard
 * header labels from a project file, unit conversion and application settings. Images are stored
 * as base64 PNG text, and chart series can be smoothed with a centered moving average before they
 * are added.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TELVORIX.PaveIR.PPM.SDK.Data;
using System.Drawing;
using System.Drawing.Imaging;
using DraraRen.SDK.Formatting;
using SerTypes;

namespace TELVORIX.PaveIR.PPM.SDK.Report
{
    public class ReportBuilder
    {
        /// <summary>
        /// The single report that every add method appends to, exposed through Report.
        /// </summary>
        private ReportDataFS report = new ReportDataFS();
        public ReportDataFS Report
        {
            get
            {
                return report;
            }
        }

        /// <summary>
        /// With a null image the element gets only its key and Value stays unset.
        /// </summary>
        public static ImageElement createImageElement(String imageId, Image image)
        {
            ImageElement imageReportEntry = new ImageElement();
            imageReportEntry.key = imageId;
            if (image != null)
            {
                using (MemoryStream stream = new MemoryStream())
                {
                    image.Save(stream, ImageFormat.Png);
                    byte[] imageBytes = stream.ToArray();
                    string imageString = Convert.ToBase64String(imageBytes);
                    imageReportEntry.Value = imageString;
                }
            }
            return imageReportEntry;
        }

        /// <summary>
        /// Only builds the element. addLabel builds the same kind of element and also appends it to
        /// the report.
        /// </summary>
        public static TextElement createTextElement(String key, String value)
        {
            TextElement textEntry = new TextElement();
            textEntry.key = key;
            textEntry.Value = value;
            return textEntry;
        }

        public void addLabel(String key, String value)
        {
            TextElement entry = new TextElement();
            entry.key = key;
            entry.Value = value;            
            report.Items.Add(entry);
        }
        public void addModuleData(ModuleElement moduleData){
            report.Items.Add(moduleData);

        }
        /// <summary>
        /// Pairs x[i] with y[i] for each index of x, so y must be at least as long as x. A null
        /// chart makes the call do nothing. The chart limits are only widened to include each point
        /// and never shrunk.
        /// </summary>
        public static void addSeriesToChart(ChartElement chart, Double[] x, Double[] y, String name, String color, int smoothingLevel = 0)
        {
            if (chart == null)
                return;

            var series = new ChartElementSeries();
            series.color = color;
            series.name = name;
            var smoothedY = y;
            // Example with smoothingLevel 1: y = [2, 4, 9] becomes [3, 5, 6.5].
            if (smoothingLevel > 0) { smoothedY = smoothValues(y, smoothingLevel); }
            for (int i = 0; i < x.Length; i++)
            {
                var point = new ChartElementSeriesPoint();
                point.x = x[i];
                point.y = smoothedY[i];
                series.point.Add(point);

                if (point.x < chart.limits.xmin)
                {
                    chart.limits.xmin = point.x;
                }
                if (point.x > chart.limits.xmax)
                {
                    chart.limits.xmax = point.x;
                }
                if (point.y < chart.limits.ymin)
                {
                    chart.limits.ymin = point.y;
                }
                if (point.y > chart.limits.ymax)
                {
                    chart.limits.ymax = point.y;
                }
            }
            chart.series.Add(series);
        }
        
        /// <summary>
        /// Splits a chart in segments 
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="segmentLength"></param>
        /// <returns></returns>
        public static List<ChartElement> splitChartInSegments(ChartElement chart, Double segmentLength)
        {
            // Each series must have at least one point. Its first and last points are read as its
            // smallest and largest x, so points are expected in ascending x order.
            List<ChartElement> segments = new List<ChartElement>();


            double minValue = double.MaxValue;
            double maxValue = double.MinValue;
            foreach (var series in chart.series)
            {
                minValue = Math.Min(series.point[0].x, minValue);
                maxValue = Math.Max(series.point[series.point.Count - 1].x, maxValue);
            }

            // Segments cover [xOffset, xOffset + segmentLength). Example with x from 0 to 250 and
            // length 100: [0,100), [100,200), then [200,250]. The last segment includes x = 250
            // because the upper bound stops applying once it reaches maxValue.
            double maxSegmentDistance = minValue + segmentLength;
            double xOffset = minValue;


            // When all x values are equal, minValue equals maxValue and an empty list is returned.
            while (xOffset < maxValue)
            {
                ChartElement segment = new ChartElement();
                segment.key = chart.key;
                segment.captions = chart.captions;
                // Each segment gets the key, captions and limits of the whole chart, so it keeps
                // the full chart's axis range.
                segment.limits = chart.limits;
                foreach (var series in chart.series)
                {
                    var segmentSeries = new ChartElementSeries();
                    segmentSeries.color = series.color;
                    segmentSeries.name = series.name;
                    foreach (var point in series.point)
                    {
                        if (point.x >= xOffset && (point.x < maxSegmentDistance || maxSegmentDistance >= maxValue))
                        {
                            segmentSeries.point.Add(point);
                        }
                    }
                    segment.series.Add(segmentSeries);
                }
                segments.Add(segment);                

                xOffset += segmentLength;
                maxSegmentDistance += segmentLength;
            }

            return segments;
        }

        /// <summary>
        /// Adds fixed header labels: profile id, creation date, lift, file name and print date.
        /// Start/end times and operator are added only when thermal data exists. Paving width and
        /// covered length are added in the current units.
        /// </summary>
        public void addLogFileData(ProjectFile projectFile, IUnits units, TELVORIX.PaveIR.PPM.SDK.Data.ApplicationSettings settings)
        {
            var projSettings = projectFile.ProjectSettings;
            // < wird in Reportvorlage verwendet zum ausfüllen der ersten Seitenvorlage, damit die erste Seite nicht neu eingelesen wird und wieder von 1 aus angefangen wird.
            addLabel("lt", "<");

            addLabel("profileId", projSettings.RoadwayID);
            addLabel("date", projSettings.CreationDate.ToShortDateString());
            // A negative lift is shown as "-".
            if (projSettings.Lift < 0)
            {
                addLabel("course", "-");
            }
            else
            {
                addLabel("course", "" + projSettings.Lift);
            }
            addLabel("logFile", Path.GetFileName(projectFile.Filename));
            addLabel("printDate", DateTime.Now.ToString("dd.MM.yyyy"));

            if (projectFile.ThermalData.Count > 0)
            {
                DateTime startTime = projectFile.ThermalData.First().TimeStamp;
                DateTime endTime = projectFile.ThermalData.Last().TimeStamp;

                //add timezone offset for ProjectSettings Version 7 projects
                //correct time zone handled in ProjectFile starting with version DraraRen 4 (ProjectSettings version 10)
                if (projSettings is ProjectSettingsV7)
                {
                    // For ProjectSettingsV7 projects both timestamps are shifted by TimeZoneBias
                    // minutes.
                    startTime = startTime.AddMinutes(((ProjectSettingsV7)projSettings).TimeZoneBias);
                    endTime = endTime.AddMinutes(((ProjectSettingsV7)projSettings).TimeZoneBias);
                }

                // Invariant culture keeps the AM/PM marker in English. For example, 14:05 gives
                // "14:05 - dd.MM.yyyy" or "2:05 PM - dd.MM.yyyy".
                var dateFormat = (settings.IsTimeFormat24h ? "HH:mm" : "h:mm tt") + " - dd.MM.yyyy";
                addLabel("startDate", startTime.ToString(dateFormat, System.Globalization.CultureInfo.InvariantCulture));
                addLabel("endDate", endTime.ToString(dateFormat, System.Globalization.CultureInfo.InvariantCulture));
                // A null or empty operator name is shown as "-".
                if (projSettings.OperatorName == null || projSettings.OperatorName == "")
                {
                    addLabel("operator", "-");
                }
                else
                {
                    addLabel("operator", projSettings.OperatorName);
                }

            }
            addLabel("projectWidth", units.ConvertHighDistanceFromCurrent(projSettings.PavingWidth).ToString("0.0 ") + units.HighDistance);
            // The length is the distance of the last thermal record minus that of the first, or 0
            // without data.
            double projectLength = projectFile.ThermalData.Count > 0 ? projectFile.ThermalData.Last().Distance - projectFile.ThermalData.First().Distance : 0;
            addLabel("length", units.ConvertHighDistanceToCurrent(projectLength / 100.0).ToString("0.0 ") + units.HighDistance);
        }

        /// <summary>
        /// Formats the absolute value with eight decimals and adds a hemisphere letter. -12.5 as a
        /// latitude gives "12.50000000°S". Values outside ±90 (latitude) or ±180 (longitude), and
        /// NaN, give "n.a.". The decimal separator follows the current culture.
        /// </summary>
        private string createGPSString(double value, bool northing)
        {
            string result = Math.Abs(value).ToString("0.00000000");
            if (northing)
            {
                if (value >= -90 && value < 0)
                    result = result + "°S";
                else if (value >= 0 && value <= 90)
                    result = result + "°N";
                else
                    return "n.a.";
            }
            else
            {
                if (value >= -180 && value < 0)
                    result = result + "°W";
                else if (value >= 0 && value <= 180)
                    result = result + "°E";
                else
                    return "n.a.";
            }
            return result;
        }

        /// <summary>
        /// Centered moving average clipped at the array ends, so edge values are averaged over
        /// fewer neighbours. For width 1, index 0 averages indices 0–1 and index 1 averages indices
        /// 0–2. Width 0 returns the input array itself.
        /// </summary>
        private static double[] smoothValues(double[] rawValues, int smoothingFilterWidth)
        {
            if (smoothingFilterWidth == 0)
            {
                return rawValues;
            }

            double[] smoothedValues = new double[rawValues.Length];

            for (int i = 0; i < rawValues.Length; i++)
            {
                int left = Math.Max(0, i - smoothingFilterWidth);
                int right = Math.Min(rawValues.Length - 1, i + smoothingFilterWidth);
                int count = 0;
                double average = 0;

                for (int j = left; j <= right; j++)
                {
                    average += rawValues[j];
                    count++;
                }

                double newAverage = average / count;
                smoothedValues[i] = newAverage;
            }
            return smoothedValues;
        }
    }
}
