/*
 * Reads a map file's lines in the constructor, checks the header line, then parses the lines from
 * Point01 to Point30 into ControlPoints. A bad format does not throw: parsing stops, Error gets a
 * message and IsLoaded is false, while a null or empty name or a failure of File.ReadAllLines
 * throws instead.
 */
namespace GaldaTix.MapMarket {
    using System;
    using System.IO;
    using System.Drawing;
    using System.Globalization;
    using GaldaTix.Controls.MapView;

    /// <summary>
    /// Загрузчик карт OziExplorer
    /// </summary>
    public sealed class OziMapLoader {
        #region ERROR STRINGS
        private const string ErrorCp = "Не известный формат точки привязки";
        #endregion ERROR STRINGS

        public string OziMapFileName { get; private set; }
        public ControlPointCollection ControlPoints { get; private set; }

        public bool IsLoaded { get; private set; }
        public string Error { get; private set; }

        private readonly string[] mapFileLines;

        public OziMapLoader(string fileName) {
            if(fileName == null)
                throw new ArgumentNullException("fileName");
            if(String.IsNullOrEmpty(fileName))
                throw new ArgumentException("File name for map is empty string");
            
            OziMapFileName = fileName;

            ControlPoints = new ControlPointCollection();
            mapFileLines = File.ReadAllLines(OziMapFileName);

            IsLoaded = LoadMap();
        }

        private bool LoadMap() {
            return CheckVersion() && LoadControlPoints();
        }

        private bool LoadControlPoints() {
            // A missing Point30 makes end -1, so begin > end catches it as well as a Point01 that
            // is missing or after Point30.
            int begin = Array.FindIndex(mapFileLines, line => line.StartsWith("Point01,xy,"));
            int end = Array.FindIndex(mapFileLines, line => line.StartsWith("Point30,xy,"));

            if(begin < 0 || begin > end) {
                Error = "Не могу определить порядок точек привязки.";
                return false;
            }

            int index = 0;
            // Every line from Point01 to Point30 must parse, in file order; with Point01 at index
            // 9 and Point30 at 38, thirty points fill slots 0 to 29.
            for(int i = begin; i <= end; ++i) {
                ControlPoint controlPoint = LoadControlPoint(mapFileLines[i]);
                // The first bad line ends loading; points stored before it stay in ControlPoints.
                if(controlPoint == null) return false;
                ControlPoints[index++] = controlPoint;
            }

            return true;
        }


        private ControlPoint LoadControlPoint(string str) {
            string[] items = str.Split(',');
            // A point line needs at least 17 comma-separated fields, since fields up to 11 are
            // read.
            if(items.Length < 17 || !items[0].StartsWith("Point")) {
                Error = ErrorCp;
                return null;
            }

            int x, y;
            decimal lat, lon;

            if(!ParseInt(items[2], out x) || !ParseInt(items[3], out y) || !ParseDegree(items[9], items[10], out lat) || !ParseDegree(items[6], items[7], out lon)) {
                Error = ErrorCp;
                return null;
            }
            // Fields 8 and 11 name the hemispheres: S and W make fields 6-7 and 9-10 negative.
            if(items[8].Trim() == "S") lon = -lon;
            if(items[11].Trim() == "W") lat = -lat;
            // The flag is true when either coordinate is non-zero, so a point whose fields were
            // all blank gets false.
            return new ControlPoint(new Point(x, y), new GeoPoint(lat, lon), lat != 0 || (lon != 0));
        }
        
        /// <summary>
        /// Degrees parse in the current culture, minutes with a dot separator; either one
        /// unparsable counts as 0, and the method always returns true. Example: 48 and 30.6 give 48
        /// + 30.6/60 = 48.51.
        /// </summary>
        private static bool ParseDegree(string strDegree, string strMinutes, out decimal degree) {
            var nfi = new NumberFormatInfo {NumberDecimalSeparator = "."};
            if (!decimal.TryParse(strDegree, out degree))
            {
                degree = 0;
            }

            decimal minutes;
            if (!decimal.TryParse(strMinutes, NumberStyles.Number, nfi, out minutes))
            {
                minutes = 0;
            }

            degree += minutes / 60.0M;

            return true;
        }

        /// <summary>
        /// Never fails: an unparsable field becomes 0.
        /// </summary>
        private static bool ParseInt(string s, out int value) {
            if(!int.TryParse(s, out value)) value = 0;
            return true;
        }

        private bool CheckVersion() {
            if(mapFileLines.Length == 0) {
                Error = "Пустой файл.";
                return false;
            }
            if(!mapFileLines[0].StartsWith("OziExplorer Map Data File Version")) {
                Error = "Не правильный формат файла.";
                return false;
            }
            return true;
        }
    }
}
