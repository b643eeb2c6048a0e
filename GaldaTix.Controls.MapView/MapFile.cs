/*
 * Converts a raster image into a tiled map file, and reads such a file back as a map source that
 * draws its tiles and converts between pixel and geographic coordinates. MapFileCreator writes a
 * header with four zeroed section offsets. It then writes every tile as a GIF in row-major order,
 * followed by a length-prefixed GIF preview and a compressed table of tile positions and lengths,
 * and finally patches the first offset to point at the preview. MapFile opens the file read-write,
 * validates the header, loads the optional control points, datum and projection, and reads the
 * tile table. Tiles are decoded into a cache only when drawn, and changes to control points, datum
 * or projection go back into the same file through UpdateGeoInfo.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using C1.C1Zip;
using GaldaTix.Drawing.Imaging;
using GaldaTix.Internal;
using GaldaTix.Internal.Drawing;

namespace GaldaTix.Controls.MapView
{
    public class MapFile : MapSource
    {
        /// <summary>
        /// Builds a new map file in one pass: construct it, call Create, then dispose it to release
        /// the source image and close the output. The tiles list only grows, so Create runs once
        /// per instance.
        /// </summary>
        internal class MapFileCreator : IDisposable
        {
            private bool disposed;
            private readonly Stream srcStream;
            private readonly Image srcBitmap;
            private readonly Stream dstStream;
            private readonly BinaryWriter binWriter;

            /// <summary>
            /// May be null, in which case no progress is reported and creation cannot be cancelled.
            /// </summary>
            private readonly EventHandler<ProgressChangedCanCancelEventArgs> progressHandler;
            private readonly object progressUserState;

            /// <summary>
            /// Offset and byte length of each written tile, in the row-major order that ReadTiles
            /// expects.
            /// </summary>
            private readonly List<TileInfo> tiles = new List<TileInfo>();

            /// <summary>
            /// Position of the first zeroed header offset, recorded by WriteHeader so that
            /// WriteTileInfo can patch it once the table has been written.
            /// </summary>
            private long posTileTable;

            public MapFileCreator(string imageFileName, string mapFileName, EventHandler<ProgressChangedCanCancelEventArgs> progressHandler, object userState)
            {
                srcStream = new MemoryMappedFile(imageFileName);
                srcBitmap = ImageFast.FromStream(srcStream, progressHandler, userState);

                // FileMode.Create truncates an existing map file. FileShare.Read lets other
                // readers open it while it is being written.
                dstStream = File.Open(mapFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read);
                binWriter = new BinaryWriter(dstStream);

                this.progressHandler = progressHandler;
                progressUserState = userState;
            }

            /// <summary>
            /// Returns false when the progress handler cancels during tile writing. The file then
            /// holds partial tiles and a zero table offset, and FromFile deletes it.
            /// </summary>
            public bool Create()
            {
                dstStream.Position = 0;

                WriteHeader();

                if (WriteImageData())
                {
                    WriteTileInfo();

                    return true;
                }

                return false;
            }

            /// <summary>
            /// Scales the whole source into a thumbnail whose longer side is 200 pixels, keeping
            /// the aspect ratio through integer division. For example, 1000x600 gives 200x120, and
            /// a square image takes the else branch and becomes 200x200.
            /// </summary>
            private void WritePreviewImage()
            {
                int w, h;

                if (srcBitmap.Width > srcBitmap.Height)
                {
                    w = 200;
                    h = (w * srcBitmap.Height) / srcBitmap.Width;
                }
                else
                {
                    h = 200;
                    w = (h * srcBitmap.Width) / srcBitmap.Height;
                }

                using (var bmp = new Bitmap(w, h))
                {
                    using (var g = Graphics.FromImage(bmp))
                    {
                        g.DrawImage(srcBitmap, new Rectangle(0, 0, w, h), new Rectangle(0, 0, srcBitmap.Width, srcBitmap.Height), GraphicsUnit.Pixel);
                    }

                    using (var ms = new MemoryStream())
                    {
                        bmp.Save(ms, ImageFormat.Gif);

                        // Left undisposed, since disposing a BinaryWriter closes the stream it
                        // wraps, and dstStream is still needed.
                        var br = new BinaryWriter(dstStream);

                        // Stored as an Int32 length followed by the GIF bytes, the form
                        // ReadPreviewImage reads back. GetBuffer can be longer than the data, so
                        // Length bounds the copy.
                        br.Write((int)ms.Length);
                        br.Write(ms.GetBuffer(), 0, (int)ms.Length);
                    }
                }
            }

            /// <summary>
            /// Layout: the magic characters, the version, image width and height and tile width and
            /// height as Int32, then four Int64 offsets for the tile table, control points, datum
            /// and projection. UpdateGeoInfo computes the control-point slot from this layout, so
            /// order and sizes must stay in step with it and with ReadHeader.
            /// </summary>
            private void WriteHeader()
            {
                binWriter.Write(HeaderMagic.ToCharArray(), 0, HeaderMagic.Length);
                binWriter.Write(HeaderVersion);

                binWriter.Write(srcBitmap.Width);
                binWriter.Write(srcBitmap.Height);

                binWriter.Write(DefaultTileSize.Width);
                binWriter.Write(DefaultTileSize.Height);

                posTileTable = dstStream.Position;

                // All four are zero at first. The table offset is patched in WriteTileInfo, and a
                // zero in the other three tells ReadHeader that the section is absent.
                binWriter.Write((Int64)0);
                binWriter.Write((Int64)0);
                binWriter.Write((Int64)0);
                binWriter.Write((Int64)0);
            }

            /// <summary>
            /// Returns false as soon as the progress handler cancels; otherwise it writes every
            /// tile and returns true.
            /// </summary>
            private bool WriteImageData()
            {
                var tileWidth = DefaultTileSize.Width;
                var tileHeight = DefaultTileSize.Height;

                // Ceiling division on each axis. With 256-pixel tiles, a 1000x600 image gives 4
                // columns by 3 rows, so 12 tiles.
                var count = (srcBitmap.Width / tileWidth + (srcBitmap.Width % tileWidth == 0 ? 0 : 1)) * (srcBitmap.Height / tileHeight + (srcBitmap.Height % tileHeight == 0 ? 0 : 1));

                var step = 0;

                using (var bmp = new Bitmap(tileWidth, tileHeight))
                using (var tileGraphics = Graphics.FromImage(bmp))
                {
                    for (var y = 0; y < srcBitmap.Height; y += tileHeight)
                    {
                        for (var x = 0; x < srcBitmap.Width; x += tileWidth)
                        {
                            // Reported before each tile from the number already written, so the
                            // value runs from 0 to below 100. With 12 tiles the last report is
                            // 100*11/12, truncated to 91.
                            if (!ReportProgress((int)(100f * step / count)))
                                return false;

                            step++;

                            // Edge tiles are clipped to the image. In the 1000x600 example the
                            // last column is 232 pixels wide and the last row is 88 high.
                            var width = Math.Min(tileWidth, srcBitmap.Width - x);
                            var height = Math.Min(tileHeight, srcBitmap.Height - y);

                            bool isdDefaultSize = width == tileWidth && height == tileHeight;

                            // Full tiles reuse the shared bitmap and Graphics. Edge tiles get
                            // their own, sized exactly to the clipped area and disposed once
                            // written.
                            var curBmp = isdDefaultSize ? bmp : new Bitmap(width, height);
                            var gfx = isdDefaultSize ? tileGraphics : Graphics.FromImage(curBmp);

                            gfx.DrawImage(srcBitmap, new Rectangle(0, 0, width, height), new Rectangle(x, y, width, height), GraphicsUnit.Pixel);

                            // The tile's byte range is measured around the write and recorded for
                            // the tile table.
                            var begPos = dstStream.Position;

                            WriteTileImage(curBmp);

                            var endPos = dstStream.Position;

                            if (!isdDefaultSize)
                            {
                                gfx.Dispose();
                                curBmp.Dispose();
                            }

                            tiles.Add(new TileInfo(begPos, (int)(endPos - begPos)));
                        }
                    }
                }

                return true;
            }

            /// <summary>
            /// Encodes the tile as GIF in memory and copies only Length bytes of the internal
            /// buffer, which can be larger than the data.
            /// </summary>
            private void WriteTileImage(Image tile)
            {
                using (var memoryStream = new MemoryStream())
                {
                    tile.Save(memoryStream, ImageFormat.Gif);

                    var buffer = memoryStream.GetBuffer();
                    dstStream.Write(buffer, 0, (int)memoryStream.Length);
                }
            }

            /// <summary>
            /// Places the preview and then the compressed table directly after the tiles, and
            /// stores the preview's start in the header. ReadTiles relies on the table following
            /// the preview immediately.
            /// </summary>
            private void WriteTileInfo()
            {
                long posZippedTileTable = dstStream.Position;

                WritePreviewImage();

                using (var zipstream = new C1ZStreamWriter(dstStream))
                using (var binaryWriter = new BinaryWriter(zipstream))
                {
                    // Keeps dstStream open when the zip stream is disposed, because the header
                    // still has to be patched afterwards.
                    zipstream.OwnsBaseStream = false;

                    for (var i = 0; i < tiles.Count; i++)
                    {
                        // Each record is an Int64 position plus an Int32 length, matching the
                        // reads in ReadTiles.
                        binaryWriter.Write(tiles[i].Position);
                        binaryWriter.Write(tiles[i].Length);
                    }
                }

                // Overwrites the first zeroed header offset with the start of the preview and
                // table.
                dstStream.Position = posTileTable;

                binWriter.Write(posZippedTileTable);
            }

            /// <summary>
            /// Returns true when there is no handler. Otherwise the handler may set Cancel, and
            /// false is returned to stop the tile loop.
            /// </summary>
            private bool ReportProgress(int step)
            {
                if (progressHandler != null)
                {
                    var e = new ProgressChangedCanCancelEventArgs(ProgressTitle, step, progressUserState)
                    {
                        Cancel = false
                    };

                    progressHandler(this, e);

                    return !e.Cancel;
                }

                return true;
            }

            /// <summary>
            /// DisposeCore checks the disposed flag, so FromFile's explicit Dispose followed by the
            /// using block's Dispose releases the resources only once.
            /// </summary>
            public void Dispose()
            {
                DisposeCore();
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Only the streams and the source image are disposed. binWriter wraps dstStream, so it
            /// needs no separate close.
            /// </summary>
            private void DisposeCore()
            {
                if (disposed)
                    return;

                if (dstStream != null)
                    dstStream.Dispose();

                if (srcBitmap != null)
                    srcBitmap.Dispose();

                if (srcStream != null)
                    srcStream.Dispose();

                disposed = true;
            }
        }

        /// <summary>
        /// A decoded tile bitmap with its grid position and pixel size. Col and Row let
        /// GetTileImage tell apart tiles that share a cache key.
        /// </summary>
        internal class CacheItem : IDisposable
        {
            public CacheItem(int col, int row, BitmapHandle bitmap, int width, int height)
            {
                this.col = col;
                this.row = row;

                this.bitmap = bitmap;

                this.width = width;
                this.height = height;
            }

            /// <summary>
            /// Releases the bitmap handle if the item is collected without Dispose having been
            /// called.
            /// </summary>
            ~CacheItem()
            {
                Dispose();
            }

            public void Dispose()
            {
                bitmap.Dispose();
            }

            public int Col
            {
                get { return col; }
            }

            public int Row
            {
                get { return row; }
            }

            public BitmapHandle Bitmap
            {
                get { return bitmap; }
            }

            public int Width
            {
                get { return width; }
            }

            public int Height
            {
                get { return height; }
            }

            private readonly int col;
            private readonly int row;

            private readonly BitmapHandle bitmap;

            private readonly int width;
            private readonly int height;
        }

        /// <summary>
        /// File offset and byte length of one GIF-encoded tile, as stored in the tile table.
        /// </summary>
        internal class TileInfo
        {
            public TileInfo(long positon, int length)
            {
                this.position = positon;
                this.length = length;
            }

            public long Position
            {
                get { return position; }
            }

            public int Length
            {
                get { return length; }
            }

            private readonly long position;
            private readonly int length;
        }

        /// <summary>
        /// Written as characters, one byte each under BinaryWriter's default UTF-8 encoding, so its
        /// Length equals its byte size in the header.
        /// </summary>
        private const string HeaderMagic = "MapMarket";
        /// <summary>
        /// ReadHeader rejects any other version.
        /// </summary>
        private const int HeaderVersion = 1;

        /// <summary>
        /// Used only when creating files; a file that is read back uses the tile size stored in its
        /// header.
        /// </summary>
        private static readonly Size DefaultTileSize = new Size(256, 256);

        /// <summary>
        /// Open read-write for the object's lifetime. Header reads, tile reads and geo-info writes
        /// all move its Position, so each of them seeks first.
        /// </summary>
        private FileStream fileStream;

        private ControlPointCollection controlPoints = new ControlPointCollection();

        private Size tileSize;
        private Size imageSize;

        /// <summary>
        /// Tile grid dimensions, derived in ReadTiles from the image and tile sizes in the header.
        /// </summary>
        private int cols;
        private int rows;
        /// <summary>
        /// Indexed as col + row * cols, the same row-major order in which tiles were written.
        /// </summary>
        private TileInfo[] tiles;

        /// <summary>
        /// Keyed by the packed column/row key from GetTileImage. ClearTileCache sets it to null,
        /// and ResetTileCache creates it again.
        /// </summary>
        private Dictionary<int, CacheItem> tilesCache = new Dictionary<int, CacheItem>();

        /// <summary>
        /// Zero when the file has no control-point section. UpdateGeoInfo then appends one and
        /// stores its offset here, so later updates overwrite the same place.
        /// </summary>
        private long posControlPoints;

        private Datum datum;
        private ITransformation projection;

        private Bitmap previewImage;

        /// <summary>
        /// Reused read buffer that grows to the largest tile read so far.
        /// </summary>
        private byte[] tileBuffer;

        /// <summary>
        /// Built by InitializeTransform: forward maps longitude/latitude to pixels, and reverse
        /// maps pixels to longitude/latitude.
        /// </summary>
        private GeorefSpline2D forwardTransform;
        private GeorefSpline2D reverseTransform;

        public string FileName
        {
            get;
            private set;
        }

        /// <summary>
        /// Opened with write access because UpdateGeoInfo writes back to the file. If ReadHeader
        /// throws, the stream is closed before the exception propagates.
        /// </summary>
        public MapFile(string fileName)
        {
            fileStream = File.Open(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);

            try
            {
                ReadHeader();
            }
            catch
            {
                fileStream.Dispose();
                throw;
            }

            FileName = fileName;
        }

        public bool IsValideControlPoints
        {
            get;
            private set;
        }

        /// <summary>
        /// Создание файла карты из файла изображения
        /// </summary>
        /// <param name="fileName">Имя файла-источника</param>
        /// <param name="mapFileName">Имя файла карты</param>
        public static MapFile FromFile(string fileName, string mapFileName, EventHandler<ProgressChangedCanCancelEventArgs> progressHandler, object userState)
        {
            using (var mapFileCreator = new MapFileCreator(fileName, mapFileName, progressHandler, userState))
            {
                // On cancellation the creator is disposed first, closing the output file, and
                // deletion is then retried for up to one second before null is returned.
                if (!mapFileCreator.Create())
                {
                    mapFileCreator.Dispose();
                    var totime = DateTime.Now + new TimeSpan(0, 0, 1);

                    while (File.Exists(mapFileName) && DateTime.Now < totime)
                    {
                        File.Delete(mapFileName);
                    }

                    return null;
                }
            }

            // Reopens the finished file, which validates it through ReadHeader.
            return new MapFile(mapFileName);
        }

        private const string ProgressTitle = "Запись файла карты";

        /// <summary>
        /// Reads fields in the order WriteHeader wrote them and throws MapFileException on a wrong
        /// magic, a wrong version, non-positive sizes or an out-of-range table offset. Each
        /// optional section is read only when its offset is non-zero. Every section reader seeks,
        /// so the tile table is read last, from its own position.
        /// </summary>
        private void ReadHeader()
        {
            var br = new BinaryReader(fileStream);

            var buffer = new char[HeaderMagic.Length];

            // Read returns fewer characters when the file is shorter than the magic.
            if (br.Read(buffer, 0, buffer.Length) != buffer.Length || String.Compare(new string(buffer), HeaderMagic) != 0)
                ThrowMapFileBadFileFormat();

            if (br.ReadInt32() != HeaderVersion)
                ThrowMapFileBadFileFormat();

            imageSize.Width = br.ReadInt32();
            imageSize.Height = br.ReadInt32();

            tileSize.Width = br.ReadInt32();
            tileSize.Height = br.ReadInt32();

            if (imageSize.Width <= 0 || imageSize.Height <= 0 || tileSize.Width <= 0 || tileSize.Height <= 0)
                ThrowMapFileBadFileFormat();

            var posZippedTileTable = br.ReadInt64();

            if(posZippedTileTable <= 0 || posZippedTileTable >= fileStream.Length)
                ThrowMapFileBadFileFormat();

            posControlPoints = br.ReadInt64();

            var posDatum = br.ReadInt64();
            var posProjection = br.ReadInt64();

            if (posControlPoints != 0)
                ReadControlPoint(posControlPoints, br);

            if (posDatum != 0)
                ReadDatum(posDatum, br);

            if (posProjection != 0)
                ReadProjection(posProjection, br);

            ReadTiles(posZippedTileTable);
        }

        private static void ThrowMapFileBadFileFormat()
        {
            throw new MapFileException("Не верный формат файла.");
        }

        /// <summary>
        /// Reads the preview at the stored offset, which leaves the stream positioned at the
        /// compressed table that follows it.
        /// </summary>
        private void ReadTiles(long posTileTable)
        {
            fileStream.Position = posTileTable;

            ReadPreviewImage();

            // Same ceiling division as the writer: 1000x600 with 256-pixel tiles gives 4 columns
            // and 3 rows.
            cols = imageSize.Width / tileSize.Width + (imageSize.Width % tileSize.Width == 0 ? 0 : 1);
            rows = imageSize.Height / tileSize.Height + (imageSize.Height % tileSize.Height == 0 ? 0 : 1);

            var tileCount = (long)cols * rows;

            // Rejects counts beyond the array limit, or larger than the file length, before
            // anything is allocated.
            if (tileCount > fileStream.Length || tileCount > int.MaxValue)
                ThrowMapFileBadFileFormat();

            tiles = new TileInfo[tileCount];

            int maxTileLength = 1;

            using (var zipStream = new C1ZStreamReader(fileStream))
            using (var binReader = new BinaryReader(zipStream))
            {
                // Leaves fileStream open when the zip reader is disposed.
                zipStream.OwnsBaseStream = false;

                for (var i = 0; i < rows; i++)
                {
                    for (var j = 0; j < cols; j++)
                    {
                        var position = binReader.ReadInt64();
                        var length = binReader.ReadInt32();

                        // Every entry must lie inside the file. The last test is written as a
                        // subtraction so that position + length cannot overflow.
                        if (position < 0 || length < 0 || position > fileStream.Length || length > fileStream.Length - position)
                            ThrowMapFileBadFileFormat();

                        if (length > maxTileLength)
                            maxTileLength = length;

                        tiles[j + i * cols] = new TileInfo(position, length);
                    }
                }
            }
        }

        /// <summary>
        /// The length is checked against the remaining bytes before the buffer is allocated. The
        /// decoded image is copied into a new Bitmap because an image from Image.FromStream needs
        /// its stream kept open, and this stream is disposed at the end of the block.
        /// </summary>
        private void ReadPreviewImage()
        {
            var br = new BinaryReader(fileStream);

            var length = br.ReadInt32();

            if (length <= 0 || length > fileStream.Length - fileStream.Position)
                ThrowMapFileBadFileFormat();

            var buffer = new byte[length];

            br.Read(buffer, 0, length);

            using (var ms = new MemoryStream(buffer, false))
            using (var image = Image.FromStream(ms))
            {
                previewImage = new Bitmap(image.Width, image.Height);

                using (var gfx = Graphics.FromImage(previewImage))
                {
                    gfx.DrawImage(image, 0, 0);
                }
            }
        }

        /// <summary>
        /// Always reads exactly 30 records, with the coordinates as WriteControlPoint stored them.
        /// </summary>
        private void ReadControlPoint(long pos, BinaryReader br)
        {
            fileStream.Seek(pos, SeekOrigin.Begin);

            for (var i = 0; i < ControlPointCollection.MaxCount; i++)
            {
                var X = br.ReadInt32();
                var Y = br.ReadInt32();
                var Long = br.ReadDecimal();
                var Lat = br.ReadDecimal();
                var Active = br.ReadBoolean();

                controlPoints[i] = new ControlPoint(new Point(X, Y), new GeoPoint(Long, Lat), Active);
            }

            InitializeTransform();
        }

        /// <summary>
        /// Rebuilds both splines from the active control points only. IsValideControlPoints then
        /// reflects whether both solved without GeorefSpline2DException, and the map rectangle is
        /// recomputed only when at least one point is active.
        /// </summary>
        private void InitializeTransform()
        {
            forwardTransform = new GeorefSpline2D(2);
            reverseTransform = new GeorefSpline2D(2);

            for (var i = 0; i < ControlPointCollection.MaxCount; i++)
            {
                if (controlPoints[i].Active)
                {
                    forwardTransform.AddPoint((double)controlPoints[i].LongLat.Long, (double)controlPoints[i].LongLat.Lat, new double[] { controlPoints[i].XY.X, controlPoints[i].XY.Y });
                    reverseTransform.AddPoint(controlPoints[i].XY.X, controlPoints[i].XY.Y, new double[] { (double)controlPoints[i].LongLat.Long, (double)controlPoints[i].LongLat.Lat });
                }
            }

            // One point gives a shift and two a similarity, so every count but zero is solved.
            if (forwardTransform.Points != 0)
            {
                var error = false;

                try
                {
                    forwardTransform.Solve();
                }
                catch (GeorefSpline2DException)
                {
                    error = true;
                }

                if (!error)
                {
                    try
                    {
                        reverseTransform.Solve();
                    }
                    catch (GeorefSpline2DException)
                    {
                        error = true;
                    }
                }

                IsValideControlPoints = !error;
            }
            else
            {
                IsValideControlPoints = false;
                return;
            }

            UpdateMapRectangle();
        }

        /// <summary>
        /// With valid points, the rectangle spans the geographic positions of the first and last
        /// pixels, (0,0) and (Width-1,Height-1). Otherwise it is emptied and the ratio set to zero.
        /// </summary>
        private void UpdateMapRectangle()
        {
            if (!IsValideControlPoints)
            {
                MapRectangle = GeoRectangle.Empty;
                QualityRatio = 0;
                return;
            }

            var topLeft = new double[2];
            var bottomRight = new double[2];

            reverseTransform.GetPoint(0, 0, topLeft);
            reverseTransform.GetPoint(Width, Height, bottomRight);

            var p_pl = PointToGeoPoint(new Point(0, 0));
            var p_pr = PointToGeoPoint(new Point(Width - 1, Height - 1));

            MapRectangle = GeoRectangle.FromLTRB(p_pl.Long, p_pl.Lat, p_pr.Long, p_pr.Lat);
            QualityRatio = CalcMapQualityRatio(ImageSize, MapRectangle.Size);
        }

        /// <summary>
        /// Pixel diagonal divided by geographic diagonal. For example, a 3000x4000 image spanning 3
        /// by 4 gives 5000 / 5 = 1000.
        /// </summary>
        private static float CalcMapQualityRatio(Size imageSize, GeoSize geoSize)
        {
            var pathLen1 = Math.Sqrt(imageSize.Width * imageSize.Width + imageSize.Height * imageSize.Height);
            var pathLen2 = Math.Sqrt((double)(geoSize.SizeLong * geoSize.SizeLong + geoSize.SizeLat * geoSize.SizeLat));

            return (float)(pathLen1 / pathLen2);
        }

        /// <summary>
        /// Writes all MaxCount slots, active or not, in the order ReadControlPoint reads them. The
        /// section therefore has a fixed size and can be overwritten in place.
        /// </summary>
        private void WriteControlPoint(long pos, BinaryWriter bw)
        {
            fileStream.Seek(pos, SeekOrigin.Begin);

            for (var i = 0; i < ControlPointCollection.MaxCount; i++)
            {
                bw.Write(controlPoints[i].XY.X);
                bw.Write(controlPoints[i].XY.Y);
                bw.Write(controlPoints[i].LongLat.Long);
                bw.Write(controlPoints[i].LongLat.Lat);
                bw.Write(controlPoints[i].Active);
            }
        }

        /// <summary>
        /// Field order must match WriteDatum: the ellipsoid name and two doubles, then the datum
        /// name and seven doubles.
        /// </summary>
        private void ReadDatum(long pos, BinaryReader br)
        {
            fileStream.Seek(pos, SeekOrigin.Begin);

            var ellipsoidName = br.ReadString();
            var ellipsoidA = br.ReadDouble();
            var ellipsoidF = br.ReadDouble();

            var ellipsoid = new Ellipsoid(ellipsoidName, ellipsoidA, ellipsoidF);

            var datumName = br.ReadString();
            var datumDX = br.ReadDouble();
            var datumDY = br.ReadDouble();
            var datumDZ = br.ReadDouble();
            var wx = br.ReadDouble();
            var wy = br.ReadDouble();
            var wz = br.ReadDouble();
            var ms = br.ReadDouble();

            datum = new Datum(datumName, ellipsoid, datumDX, datumDY, datumDZ, wx, wy, wz, ms);
        }

        private void WriteDatum(long pos, BinaryWriter bw)
        {
            if (datum == null)
                return;

            fileStream.Seek(pos, SeekOrigin.Begin);

            bw.Write(datum.Ellipsoid.Name);
            bw.Write(datum.Ellipsoid.A);
            bw.Write(datum.Ellipsoid.F);

            bw.Write(datum.Name);
            bw.Write(datum.DX);
            bw.Write(datum.DY);
            bw.Write(datum.DZ);
            bw.Write(datum.WX);
            bw.Write(datum.WY);
            bw.Write(datum.WZ);
            bw.Write(datum.MS);
        }

        /// <summary>
        /// An Int32 type code selects the projection class, which then reads its own parameters
        /// from fileStream. Codes 0, 1 and 2 must match WriteProjection, and any other code throws.
        /// </summary>
        private void ReadProjection(long pos, BinaryReader br)
        {
            fileStream.Seek(pos, SeekOrigin.Begin);

            var mapProjectioType = br.ReadInt32();

            switch (mapProjectioType)
            {
                case 0:
                    projection = new LongLatTransformation(fileStream);
                    break;

                case 1:
                    projection = new MercatorFromLL(fileStream);
                    break;

                case 2:
                    projection = new TransverseMercatorFromLL(fileStream);
                    break;

                default:
                    throw new MapFileException("Не известная проекция.");
            }
        }

        /// <summary>
        /// Dispatches on the exact runtime type name, so any type with another name, subclasses
        /// included, throws as an unknown projection.
        /// </summary>
        private void WriteProjection(long pos, BinaryWriter bw)
        {
            if (projection == null)
                return;

            fileStream.Seek(pos, SeekOrigin.Begin);

            switch (projection.GetType().Name)
            {
                case "LongLatTransformation":
                    bw.Write(0);
                    ((LongLatTransformation)projection).Write(fileStream);
                    break;

                case "MercatorFromLL":
                    bw.Write(1);
                    ((MercatorFromLL)projection).Write(fileStream);
                    break;

                case "TransverseMercatorFromLL":
                    bw.Write(2);
                    ((TransverseMercatorFromLL)projection).Write(fileStream);
                    break;

                default:
                    throw new MapFileException("Не известная проекция.");
            }
        }

        /// <summary>
        /// Rewrites the control points at their stored offset, or appends them at the end of the
        /// file when there are none yet. It then writes the datum and projection right after them
        /// and stores all three offsets in the header, recording an absent datum or projection as
        /// zero.
        /// </summary>
        public void UpdateGeoInfo()
        {
            var posCP = posControlPoints;
            var posD = (long)0;
            var posP = (long)0;

            if (posCP == 0)
                posControlPoints = posCP = fileStream.Length;

            var bw = new BinaryWriter(fileStream);

            WriteControlPoint(posCP, bw);

            if (datum != null)
            {
                posD = fileStream.Position;
                WriteDatum(posD, bw);
            }

            if (projection != null)
            {
                posP = fileStream.Position;
                WriteProjection(posP, bw);
            }

            // Skips the magic, the version, the four size fields and the tile table offset to
            // reach the control-point slot: 9 + 5 * 4 + 8 = 37 bytes.
            fileStream.Position = HeaderMagic.Length + sizeof(int) + sizeof(int) + sizeof(int) + sizeof(int) + sizeof(int) + sizeof(long);

            bw.Write(posCP);
            bw.Write(posD);
            bw.Write(posP);

            bw.Flush();
        }


        public override bool CanTransform
        {
            get
            {
                return forwardTransform != null && reverseTransform != null && IsValideControlPoints;
            }
        }

        /// <summary>
        /// Setting the datum writes the geo info to the file immediately.
        /// </summary>
        public override Datum Datum
        {
            get
            {
                return datum;
            }
            set
            {
                datum = value;

                UpdateGeoInfo();
            }
        }

        /// <summary>
        /// The setter saves the new points first, then rebuilds the splines from them.
        /// </summary>
        internal override ControlPointCollection ControlPoints
        {
            get
            {
                return controlPoints;
            }
            set
            {
                controlPoints = value;

                UpdateGeoInfo();
                InitializeTransform();
            }
        }

        public override ITransformation Projection
        {
            get
            {
                return projection;
            }
            set
            {
                projection = value;

                // Persists the new projection into the file right away.
                UpdateGeoInfo();
            }
        }

        public override int Width
        {
            get { return imageSize.Width; }
        }

        public override int Height
        {
            get { return imageSize.Height; }
        }

        public override int TileWidth
        {
            get { return tileSize.Width; }
        }

        public override int TileHeight
        {
            get { return tileSize.Height; }
        }

        public override Image PreviewImage
        {
            get { return previewImage; }
        }

        /// <summary>
        /// Closes the file and disposes all cached tiles, leaving tilesCache null.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (fileStream != null)
            {
                fileStream.Dispose();
                fileStream.Close();
                fileStream = null;
            }

            ClearTileCache();
        }

        /// <summary>
        /// ClearTileCache leaves the field null, so a new dictionary is needed before tiles can be
        /// cached again.
        /// </summary>
        public void ResetTileCache()
        {
            ClearTileCache();
            tilesCache = new Dictionary<int, CacheItem>();
        }

        private void ClearTileCache()
        {
            if (tilesCache == null)
                return;

            foreach (var item in tilesCache.Values)
            {
                item.Dispose();
            }

            tilesCache.Clear();
            tilesCache = null;
        }

        /// <summary>
        /// Rounds the spline result to the nearest pixel.
        /// </summary>
        private Point GeoPointToPointInternal(GeoPoint longLat)
        {
            var p = new double[2];
            forwardTransform.GetPoint((double)longLat.Long, (double)longLat.Lat, p);

            return new Point((int)Math.Round(p[0]), (int)Math.Round(p[1]));
        }

        private GeoPoint PointToGeoPointInternal(Point point)
        {
            var p = new double[2];
            reverseTransform.GetPoint(point.X, point.Y, p);

            return new GeoPoint(p[0], p[1]);
        }

        /// <summary>
        /// Converts only the top-left and bottom-right corners.
        /// </summary>
        private Rectangle GeoRectangleToImageRectangleInt(GeoRectangle geoRect)
        {
            double[] p1 = new double[2];
            double[] p2 = new double[2];

            forwardTransform.GetPoint((double)geoRect.Left, (double)geoRect.Top, p1);
            forwardTransform.GetPoint((double)geoRect.Right, (double)geoRect.Bottom, p2);

            return Rectangle.FromLTRB((int)Math.Round(p1[0]), (int)Math.Round(p1[1]), (int)Math.Round(p2[0]), (int)Math.Round(p2[1]));
        }

        private GeoRectangle ImageRectangleToGeoRectangleInt(Rectangle imageRect)
        {
            var point = new double[2];

            reverseTransform.GetPoint(imageRect.Left, imageRect.Top, point);

            var left = point[0];
            var top = point[1];

            reverseTransform.GetPoint(imageRect.Right, imageRect.Bottom, point);

            var right = point[0];
            var bottom = point[1];

            return GeoRectangle.FromLTRB((decimal)left, (decimal)top, (decimal)right, (decimal)bottom);
        }

        /// <exception cref="MapSourceDontCanTransformException"></exception>
        public override Point GeoPointToPoint(GeoPoint longLat)
        {
            if (!CanTransform)
                throw new MapSourceDontCanTransformException();

            return GeoPointToPointInternal(longLat);
        }

        /// <exception cref="MapSourceDontCanTransformException"></exception>
        public override GeoPoint PointToGeoPoint(Point point)
        {
            if (!CanTransform)
                throw new MapSourceDontCanTransformException();

            return PointToGeoPointInternal(point);
        }

        /// <exception cref="MapSourceDontCanTransformException"></exception>
        public override Rectangle GeoRectangleToImageRectangle(GeoRectangle geoRect)
        {
            if (!CanTransform)
                throw new MapSourceDontCanTransformException();

            return GeoRectangleToImageRectangleInt(geoRect);
        }

        /// <exception cref="MapSourceDontCanTransformException"></exception>
        public override GeoRectangle ImageRectangleToGeoRectangle(Rectangle imageRect)
        {
            if(!CanTransform)
                throw new MapSourceDontCanTransformException();

            return ImageRectangleToGeoRectangleInt(imageRect);
        }

        public override void Draw(DcHandle dstDC, Rectangle clip, Size clipOffset, float zoomFactor)
        {
            if (dstDC == null)
                throw new ArgumentNullException("dstDC");

            // The clip is clamped to the image, so its width or height can become zero or negative
            // when it starts beyond the image.
            clip.X = Math.Max(clip.X, 0);
            clip.Y = Math.Max(clip.Y, 0);

            clip.Width = Math.Min(clip.Width, Width - clip.X);
            clip.Height = Math.Min(clip.Height, Height - clip.Y);

            // Example with 256-pixel tiles, clip X 300 and width 400: tcol1 is 1, Right 700 gives
            // tcol2 2, and clipLeft is 44.
            int tcol1 = (int)Math.Floor((float)clip.Left / TileWidth);
            int tcol2 = Math.Min((int)Math.Floor((float)clip.Right / TileWidth), cols - 1);

            int trow1 = (int)Math.Floor((float)clip.Top / TileHeight);
            int trow2 = Math.Min((int)Math.Floor((float)clip.Bottom / TileHeight), rows - 1);

            int clipLeft = clip.Left % TileWidth;
            int clipTop = clip.Top % TileHeight;

            using (var dc = DcHandle.CreateCompatibleDC(dstDC))
            {
                for (int row = trow1; row <= trow2; row++)
                {
                    // Tile top relative to the clip. It is negative only for the first row when
                    // the clip starts inside that tile, and bitmapTop then skips the hidden part.
                    int ty = (row - trow1) * TileHeight - clipTop;
                    int top = ty < 0 ? 0 : ty;
                    int bitmapTop = ty < 0 ? -ty : 0;

                    for (int col = tcol1; col <= tcol2; col++)
                    {
                        var cachedItem = GetTileImage(col, row);

                        var bmpHandle = dc.SelectObject(cachedItem.Bitmap);

                        int tx = (col - tcol1) * TileWidth - clipLeft;
                        int left = tx < 0 ? 0 : tx;
                        int bitmapLeft = tx < 0 ? -tx : 0;

                        // Continuing the example: column 1 has tx -44, so it draws 212 pixels from
                        // source offset 44; column 2 has tx 212, so it draws min(256, 400-212) =
                        // 188. Together they fill 400.
                        int width = tx < 0 ? Math.Min(cachedItem.Width + tx, clip.Width) : Math.Min(cachedItem.Width, clip.Width - left);
                        int height = ty < 0 ? Math.Min(cachedItem.Height + ty, clip.Height) : Math.Min(cachedItem.Height, clip.Height - top);

                        // Scales destination position and size by zoomFactor, truncating the
                        // position and rounding the size up.
                        dstDC.StretchBlt(clipOffset.Width + (int)Math.Truncate(left * zoomFactor),
                                         clipOffset.Height + (int)Math.Truncate(top * zoomFactor),
                                         (int)Math.Ceiling(width * zoomFactor),
                                         (int)Math.Ceiling(height * zoomFactor),
                                         dc,
                                         bitmapLeft,
                                         bitmapTop,
                                         width,
                                         height,
                                         DcHandle.RopMode.SrcCopy);

                        // Puts back the previous bitmap before the next tile is selected or the DC
                        // is disposed.
                        dc.SelectObject(bmpHandle);
                    }
                }
            }
        }

        /// <summary>
        /// Packs the low 8 bits of column and row into one key, so col 3 and col 259 in row 5 both
        /// give 0x0305. A hit for a different tile is disposed and replaced, which caps the cache
        /// at 65536 entries.
        /// </summary>
        private CacheItem GetTileImage(int col, int row)
        {
            var key = ((col & 0xFF) << 8) | (row & 0xFF);

            CacheItem cachedItem;

            if (tilesCache.TryGetValue(key, out cachedItem))
            {
                if (cachedItem.Col == col && cachedItem.Row == row)
                    return cachedItem;

                cachedItem.Dispose();
            }

            var tileInfo = tiles[col + row * cols];

            fileStream.Position = tileInfo.Position;

            // The buffer only grows, which is why the tile length is passed along with it.
            if (tileBuffer == null)
                tileBuffer = new byte[tileInfo.Length];
            else if (tileBuffer.Length < tileInfo.Length)
                tileBuffer = new byte[tileInfo.Length];

            fileStream.Read(tileBuffer, 0, tileInfo.Length);

            // The decoded image is disposed after the using block; the cache keeps the
            // BitmapHandle built from it, along with its size.
            using (var bmp = ImageFast.FromBuffer(tileBuffer, tileInfo.Length))
                tilesCache[key] = cachedItem = new CacheItem(col, row, new BitmapHandle(bmp), bmp.Width, bmp.Height);

            return cachedItem;
        }
    }
}
