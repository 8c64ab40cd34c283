// Stand-in for the MUGConvertWSQ library (clsMUGConvertWSQ: WSQ <-> BMP conversion). It is a stand-in used to
// run and test the program on this machine. Its "WSQ" is a plain lossless format, not real WSQ:
//   FF A0 | width UInt16 big-endian | height UInt16 big-endian | width*height 8-bit grey pixels, top row first | FF A1
// The BMP side is a real 8-bit greyscale BMP (BITMAPINFOHEADER, 256-entry grey palette, bottom-up rows
// padded to 4 bytes).
using System;

namespace MUGConvertWSQ
{
    public class clsMUGConvertWSQ
    {
        private const int FileHeaderSize = 14;
        private const int InfoHeaderSize = 40;
        private const int PaletteSize = 256 * 4;

        public string LastError { get; private set; } = string.Empty;

        /// <summary>
        /// Real WSQ decoding expands wavelet-compressed data; this stub only copies the
        /// uncompressed pixels of the frame described above. Any data not in exactly that frame is
        /// refused with 1 and a LastError text.
        /// </summary>
        public int ConvertWSQtoBMP(byte[] wsq, ref byte[] bmp)
        {
            if (wsq == null || wsq.Length < 8)
                return Fail("WSQ data is missing or shorter than its 8-byte frame");
            if (wsq[0] != 0xFF || wsq[1] != 0xA0)
                return Fail("WSQ data does not start with FF A0");
            int width = (wsq[2] << 8) | wsq[3];
            int height = (wsq[4] << 8) | wsq[5];
            if (width == 0 || height == 0)
                return Fail("WSQ image size is " + width + "x" + height);
            if (wsq.Length != 6 + width * height + 2)
                return Fail("WSQ data is " + wsq.Length + " bytes, expected " + (6 + width * height + 2) + " for " + width + "x" + height);
            if (wsq[wsq.Length - 2] != 0xFF || wsq[wsq.Length - 1] != 0xA1)
                return Fail("WSQ data does not end with FF A1");

            int stride = (width + 3) / 4 * 4;
            int offset = FileHeaderSize + InfoHeaderSize + PaletteSize;
            byte[] b = new byte[offset + stride * height];

            // BITMAPFILEHEADER
            b[0] = (byte)'B';
            b[1] = (byte)'M';
            PutInt32(b, 2, b.Length);
            PutInt32(b, 10, offset);
            // BITMAPINFOHEADER
            PutInt32(b, 14, InfoHeaderSize);
            PutInt32(b, 18, width);
            PutInt32(b, 22, height);
            PutInt16(b, 26, 1);          // planes
            PutInt16(b, 28, 8);          // bits per pixel
            PutInt32(b, 30, 0);          // BI_RGB
            PutInt32(b, 34, stride * height);
            PutInt32(b, 46, 256);        // colours used
            // grey palette
            for (int i = 0; i < 256; i++)
            {
                int p = FileHeaderSize + InfoHeaderSize + i * 4;
                b[p] = b[p + 1] = b[p + 2] = (byte)i;
            }
            // rows bottom-up
            for (int y = 0; y < height; y++)
                Buffer.BlockCopy(wsq, 6 + y * width, b, offset + (height - 1 - y) * stride, width);

            bmp = b;
            LastError = string.Empty;
            return 0;
        }

        /// <summary>
        /// Real WSQ encoding is lossy. Here each pixel is stored as the mean of its palette entry's
        /// blue, green and red bytes, and nothing is compressed, so converting back with
        /// ConvertWSQtoBMP gives exactly those grey values.
        /// </summary>
        public int ConvertBMPtoWSQ(byte[] bmp, ref byte[] wsq)
        {
            if (bmp == null || bmp.Length < FileHeaderSize + InfoHeaderSize)
                return Fail("BMP data is missing or shorter than its headers");
            if (bmp[0] != 'B' || bmp[1] != 'M')
                return Fail("BMP data does not start with BM");
            int offset = BitConverter.ToInt32(bmp, 10);
            int headerSize = BitConverter.ToInt32(bmp, 14);
            int width = BitConverter.ToInt32(bmp, 18);
            int height = BitConverter.ToInt32(bmp, 22);
            int bits = BitConverter.ToInt16(bmp, 28);
            int compression = BitConverter.ToInt32(bmp, 30);
            int colours = BitConverter.ToInt32(bmp, 46);
            if (headerSize < InfoHeaderSize)
                return Fail("BMP info header is " + headerSize + " bytes, expected at least 40");
            if (bits != 8)
                return Fail("BMP has " + bits + " bits per pixel, expected 8");
            if (compression != 0)
                return Fail("BMP is compressed (" + compression + "), expected uncompressed");
            bool bottomUp = height > 0;
            height = Math.Abs(height);
            if (width <= 0 || height == 0 || width > 0xFFFF || height > 0xFFFF)
                return Fail("BMP image size " + width + "x" + height + " does not fit");
            if (colours == 0)
                colours = 256;
            int palette = FileHeaderSize + headerSize;
            int stride = (width + 3) / 4 * 4;
            if (palette + colours * 4 > bmp.Length || offset + (long)stride * height > bmp.Length)
                return Fail("BMP data is " + bmp.Length + " bytes, too short for its " + width + "x" + height + " pixels");

            byte[] w = new byte[6 + width * height + 2];
            w[0] = 0xFF;
            w[1] = 0xA0;
            w[2] = (byte)(width >> 8);
            w[3] = (byte)width;
            w[4] = (byte)(height >> 8);
            w[5] = (byte)height;
            for (int y = 0; y < height; y++)
            {
                int row = offset + (bottomUp ? height - 1 - y : y) * stride;
                for (int x = 0; x < width; x++)
                {
                    int index = bmp[row + x];
                    if (index >= colours)
                        return Fail("BMP pixel uses colour " + index + " of a " + colours + "-colour palette");
                    int p = palette + index * 4;
                    w[6 + y * width + x] = (byte)((bmp[p] + bmp[p + 1] + bmp[p + 2]) / 3);
                }
            }
            w[w.Length - 2] = 0xFF;
            w[w.Length - 1] = 0xA1;

            wsq = w;
            LastError = string.Empty;
            return 0;
        }

        private int Fail(string why)
        {
            LastError = why;
            return 1;
        }

        private static void PutInt32(byte[] b, int at, int v)
        {
            b[at] = (byte)v;
            b[at + 1] = (byte)(v >> 8);
            b[at + 2] = (byte)(v >> 16);
            b[at + 3] = (byte)(v >> 24);
        }

        private static void PutInt16(byte[] b, int at, int v)
        {
            b[at] = (byte)v;
            b[at + 1] = (byte)(v >> 8);
        }
    }
}
