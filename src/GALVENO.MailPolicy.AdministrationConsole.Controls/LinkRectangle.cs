using System;
using System.Drawing;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls
{
    /// <summary>
    /// the link rectangle used in RuleLabel
    /// checkd RuleListBoxItem control whether on link
    /// </summary>
    public class LinkRectangle
    {
        /// <summary>
        /// linkIndex
        /// </summary>
        private int _linkIndex = -1;
        /// <summary>
        /// Gets or sets the link index.
        /// </summary>
        /// <value>The link index.</value>
        public int LinkIndex
        {
            // Zero-based position of the link among the <[>...<]> markers of the text; a link of
            // several words yields one rectangle per word, all with the same index.
            get { return _linkIndex; }
            set { _linkIndex = value; }
        }
        /// <summary>
        /// rectangle
        /// </summary>
        private Rectangle _rectangle;
        /// <summary>
        /// Gets or sets the rectangle.
        /// </summary>
        /// <value>The rectangle.</value>
        public Rectangle Rectangle
        {
            // Client coordinates of the owning control, as compared against
            // PointToClient(Cursor.Position).
            get { return _rectangle; }
            set { _rectangle = value; }
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="LinkRectangle"/> class.
        /// </summary>
        /// <param name="linkIndex">Index of the link.</param>
        /// <param name="rectangle">The rectangle.</param>
        public LinkRectangle(int linkIndex, Rectangle rectangle)
        {
            this._linkIndex = linkIndex;
            this._rectangle = rectangle;
        }
    }
}
