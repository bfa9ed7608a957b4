// Stand-in for the TransparentRichTextBox control library, which no registry serves. The wizards
// use it as a read-only text area over their background picture: a RichTextBox whose background
// is transparent, so the parent's background shows through behind the text.
using System.Drawing;
using System.Windows.Forms;

namespace TransparentRichTextBox
{
    public class TransparentRichTextBox : RichTextBox
    {
        public TransparentRichTextBox()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = Color.Transparent;
        }
    }
}
