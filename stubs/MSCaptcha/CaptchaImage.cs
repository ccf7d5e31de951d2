// Stand-in for MSCaptcha's CaptchaImage (not served here), with the members that 002 calls: Text is
// drawn at random from TextChars on first reading, and RenderImage draws it in FontColor on a
// BackColor bitmap, each character a little turned, over a few noise lines (System.Drawing).
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Security.Cryptography;
using System.Text;

namespace MSCaptcha
{
    public class CaptchaImage
    {
        private const int TextLength = 5;
        private const int Width = 180;
        private const int Height = 50;
        private static readonly RandomNumberGenerator Rng = new RNGCryptoServiceProvider();
        private string _text;

        public string TextChars { get; set; } = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
        public Color BackColor { get; set; } = Color.White;
        public Color FontColor { get; set; } = Color.Black;

        public string Text
        {
            get
            {
                if (_text == null)
                {
                    var sb = new StringBuilder(TextLength);
                    for (int i = 0; i < TextLength; i++) sb.Append(TextChars[Next(TextChars.Length)]);
                    _text = sb.ToString();
                }
                return _text;
            }
        }

        public Bitmap RenderImage()
        {
            var bmp = new Bitmap(Width, Height);
            using (var g = Graphics.FromImage(bmp))
            using (var font = new Font(FontFamily.GenericSansSerif, 22, FontStyle.Bold, GraphicsUnit.Pixel))
            using (var brush = new SolidBrush(FontColor))
            using (var pen = new Pen(FontColor, 1))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.Clear(BackColor);
                for (int i = 0; i < 4; i++)
                    g.DrawLine(pen, Next(Width), Next(Height), Next(Width), Next(Height));
                string text = Text;
                float step = (float)Width / (text.Length + 1);
                for (int i = 0; i < text.Length; i++)
                {
                    g.ResetTransform();
                    g.TranslateTransform(step * (i + 0.5f) + Next(6), 10 + Next(8));
                    g.RotateTransform(Next(31) - 15);
                    g.DrawString(text[i].ToString(), font, brush, 0, 0);
                }
            }
            return bmp;
        }

        private static int Next(int max)
        {
            var b = new byte[4];
            Rng.GetBytes(b);
            return (int)(BitConverter.ToUInt32(b, 0) % (uint)max);
        }
    }
}
