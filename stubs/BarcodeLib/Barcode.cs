// Stand-in for the BarcodeLib library, which NuGet does not serve: the members EmailSms's WordInterop calls
// (Barcode, RotateFlipType, Encode, TYPE.EAN13). The bars are drawn by ZXing.Net.
using System;
using System.Drawing;
using ZXing;
using ZXing.Common;

namespace BarcodeLib
{
    public enum TYPE { EAN13 }

    public class Barcode : IDisposable
    {
        public RotateFlipType RotateFlipType { get; set; } = RotateFlipType.RotateNoneFlipNone;

        /// <summary>Draws the code at width x height pixels (a 12-digit EAN-13 gets its check digit), then rotates it.</summary>
        public Image Encode(TYPE type, string data, int width, int height)
        {
            var writer = new BarcodeWriter
            {
                Format = BarcodeFormat.EAN_13,
                Options = new EncodingOptions { Width = width, Height = height, Margin = 0 }
            };
            // A copy in the default pixel format: libgdiplus cannot rotate the writer's own bitmap.
            using (Bitmap drawn = writer.Write(data))
            {
                var image = new Bitmap(drawn);
                image.RotateFlip(RotateFlipType);
                return image;
            }
        }

        public void Dispose() { }
    }
}
