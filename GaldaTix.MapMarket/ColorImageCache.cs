/*
 * Produces recoloured copies of one base image and caches them by colour. The constructor copies
 * the source into a private 32-bit ARGB bitmap. The indexer returns the cached bitmap for an ARGB
 * value, or builds one with GetImage. GetImage replaces every pixel equal to the mask colour with
 * the requested colour and copies all other pixels unchanged. Cached bitmaps stay owned by the
 * cache, and Dispose disposes them together with the base copy.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Кеш раскрашенных изображений.
    /// </summary>
    public sealed class ColorImageCache:IDisposable
    {
        #region Поля
        /// <summary>
        /// Always Format32bppArgb, so GetImage can step through each row four bytes per pixel.
        /// </summary>
        private readonly Bitmap baseImage;
        /// <summary>
        /// Keyed by the requested ARGB value; each key holds one bitmap, built on its first
        /// request.
        /// </summary>
        private readonly Dictionary<Int32, Bitmap> bitmaps=new Dictionary<Int32, Bitmap>();
        #endregion

        #region Конструктор/деструктор

        /// <summary>
        /// Конструктор класса <see cref="GaldaTix.MapMarket.ColorImageCache"/>.
        /// </summary>
        /// <param name="baseImage">Базовое изображение.</param>
        public ColorImageCache(Image baseImage)
        {
            // Copying into a fresh 32bpp ARGB bitmap fixes the pixel layout whatever format the
            // source had; the source itself is not kept.
            this.baseImage = new Bitmap(baseImage.Width, baseImage.Height, PixelFormat.Format32bppArgb);
            using(var gr=Graphics.FromImage(this.baseImage))
            {
                gr.DrawImageUnscaled(baseImage, 0, 0);
            }
        }

        #endregion

        #region Свойства

        /// <summary>
        /// Получить цветное изображение.
        /// </summary>
        /// <param name="argb">Цвет.</param>
        /// <returns>Изображение.</returns>
        public Bitmap this[int argb]
        {
            get
            {
                Bitmap bmp;
                // A hit returns the same Bitmap instance every time, and Dispose later disposes
                // it, so callers must not dispose it themselves.
                if(bitmaps.TryGetValue(argb, out bmp))
                {
                    return bmp;
                }
                if (bmp != null)
                {
                    bmp.Dispose();
                }

                bmp = GetImage(argb);
                bitmaps[argb] = bmp;
                return bmp;
            }
        }
        #endregion

        #region Методы
        /// <summary>
        /// Освобождает ресурсы, занятые текущим экземпляром.
        /// </summary>
        public void Dispose()
        {
            if (bitmaps.Count > 0)
            {
                foreach(var bmp in bitmaps.Values)
                {
                    bmp.Dispose();
                }
                bitmaps.Clear();
            }
            baseImage.Dispose();
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Деструктор класса <see cref="GaldaTix.MapMarket.ColorImageCache"/>.
        /// </summary>
        ~ColorImageCache()
        {
            Dispose();
        }

        /// <summary>
        /// Получить изображение.
        /// </summary>
        /// <param name="argb">Цвет.</param>
        private unsafe Bitmap GetImage(Int32 argb)
        {
            var bmp = new Bitmap(baseImage.Width, baseImage.Height, baseImage.PixelFormat);
            var bmpData = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite,
                bmp.PixelFormat);
            var baseImageData = baseImage.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly,
                baseImage.PixelFormat);
            // An opaque pixel with red 0 and green and blue 255; only exact matches, alpha
            // included, are replaced.
            var mask = Color.FromArgb(0, 255, 255).ToArgb();
            var a = argb;
            for (int y = 0; y < bmp.Height; ++y)
            {
                // Each row starts at Scan0 plus Stride times y, because Stride may include padding
                // past Width times 4 bytes.
                var dest = (byte*) ((nint)bmpData.Scan0.ToPointer() + bmpData.Stride * y);
                var src = (byte*) ((nint)baseImageData.Scan0.ToPointer() + baseImageData.Stride * y);
                for (int x = 0; x < bmp.Width; ++x)
                {
                    // For 32bppArgb data in little-endian memory, four bytes read as one Int32
                    // give the same value as Color.ToArgb, so a single compare checks the whole
                    // pixel.
                    if (*((int*) src) == mask)
                    {
                        *((int*) dest) = a;
                    }
                    else
                    {
                        *((int*) dest) = *((int*) src);
                    }
                    src += 4;
                    dest += 4;
                }
            }
            baseImage.UnlockBits(baseImageData);
            bmp.UnlockBits(bmpData);
            return bmp;
        }
        #endregion
    }
}
