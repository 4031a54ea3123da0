using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace RENVATEC.Spa.Helper
{
    /// <summary>
    /// The captcha of the login page: a random code and a PNG picture of it, with noise lines and
    /// dots and each character slightly turned, so that it is read by a person.
    /// </summary>
    public class ValidateCode
    {
        // Letters and digits that cannot be taken for one another (no 0/O, 1/I/l).
        private const string Characters = "23456789ABCDEFGHJKLMNPQRSTUVWXYZabcdefghjkmnpqrstuvwxyz";

        private readonly Random random;

        public ValidateCode()
        {
            var seed = new byte[4];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(seed);
            }
            random = new Random(BitConverter.ToInt32(seed, 0));
        }

        /// <summary>
        /// Returns a random code of the given length.
        /// </summary>
        public string CreateValidateCode(int length)
        {
            var code = new StringBuilder(length);
            for (int i = 0; i < length; i++)
            {
                code.Append(Characters[random.Next(Characters.Length)]);
            }
            return code.ToString();
        }

        /// <summary>
        /// Returns the PNG bytes of a picture showing the code.
        /// </summary>
        public byte[] CreateValidateGraphic(string validateCode)
        {
            int width = validateCode.Length * 16 + 12;
            const int height = 30;
            using (var image = new Bitmap(width, height))
            using (Graphics g = Graphics.FromImage(image))
            using (var font = new Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold, GraphicsUnit.Pixel))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.Clear(Color.White);
                for (int i = 0; i < 12; i++)
                {
                    using (var pen = new Pen(RandomColor(160, 230)))
                    {
                        g.DrawLine(pen, random.Next(width), random.Next(height), random.Next(width), random.Next(height));
                    }
                }
                for (int i = 0; i < validateCode.Length; i++)
                {
                    GraphicsState state = g.Save();
                    g.TranslateTransform(8 + i * 16, 6);
                    g.RotateTransform(random.Next(-15, 16));
                    using (var brush = new SolidBrush(RandomColor(0, 120)))
                    {
                        g.DrawString(validateCode[i].ToString(), font, brush, 0, 0);
                    }
                    g.Restore(state);
                }
                for (int i = 0; i < width * height / 20; i++)
                {
                    image.SetPixel(random.Next(width), random.Next(height), RandomColor(100, 250));
                }
                g.DrawRectangle(Pens.Silver, 0, 0, width - 1, height - 1);
                using (var stream = new MemoryStream())
                {
                    image.Save(stream, ImageFormat.Png);
                    return stream.ToArray();
                }
            }
        }

        private Color RandomColor(int low, int high)
        {
            return Color.FromArgb(random.Next(low, high), random.Next(low, high), random.Next(low, high));
        }
    }
}
