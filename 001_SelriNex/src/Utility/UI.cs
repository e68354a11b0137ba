/*
 * Draws a string centred horizontally and vertically over a PictureBox's image, for a Paint
 * handler that passes in its own text and brush.
 */
using System.Drawing;
using System.Windows.Forms;

namespace SelriNex.Utility
{
    public class UI
    {
        public static void pictureBox_Paint(object sender, PaintEventArgs e, string showText, Brush b)
        {
            using (Font f = new Font("Arial", 10.5f))
            {
                StringFormat format = new StringFormat();

                format.Alignment = StringAlignment.Center;
                format.LineAlignment = StringAlignment.Center;
                // The rectangle takes the image's size, not the control's, so sender must be a
                // PictureBox with a non-null Image, and the text is centred within the image area
                // measured from the top-left corner.
                RectangleF rect = new Rectangle(0, 0, ((PictureBox)sender).Image.Width, ((PictureBox)sender).Image.Height);
                e.Graphics.DrawString(showText, f, b, rect, format);
            }
        }
    }
}
