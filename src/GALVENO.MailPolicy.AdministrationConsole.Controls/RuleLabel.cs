using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Text.RegularExpressions;
using System.ComponentModel;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls
{
    /// <summary>
    /// Represents a rule label with blue hypertext links
    /// </summary>
    public class RuleLabel : Label
    {
        #region LinkEventArgs
        /// <summary>
        /// link event arg used in LinkClick event
        /// </summary>
        public class LinkEventArg : EventArgs
        {
            /// <summary>
            /// link index
            /// </summary>
            private int _linkIndex = -1;
            /// <summary>
            /// Gets or sets the link index.
            /// </summary>
            /// <value>The link index.</value>
            public int LinkIndex
            {
                get { return _linkIndex; }
                set { _linkIndex = value; }
            }
            /// <summary>
            /// Initializes a new instance of the <see cref="LinkEventArg"/> class.
            /// </summary>
            /// <param name="linkIndex">Index of the link.</param>
            public LinkEventArg(int linkIndex)
            {
                _linkIndex = linkIndex;
            }
        }
        #endregion

        /// <summary>
        /// link click
        /// </summary>
        public event EventHandler<LinkEventArg> LinkClick;

        #region event
        /// <summary>
        /// Handles the <see cref="E:LinkClick"/> event.
        /// </summary>
        /// <param name="linkIndex">Index of the link.</param>
        private void OnLinkClick(int linkIndex)
        {
            
            if (LinkClick != null)
                LinkClick(this, new LinkEventArg(linkIndex));
           
        }
        #endregion
        /// <summary>
        /// whole text
        /// </summary>
        private string _text = String.Empty;        
        /// <summary>
        /// save links whose forecolor is blue and display rule string
        /// </summary>
        List<LinkRectangle> _linksRectangles = new List<LinkRectangle>();
        /// <summary>
        /// text of link saved in sequence
        /// </summary>
        List<string> _links = new List<string>();
        /// <summary>
        /// Initializes a new instance of the <see cref="RuleLabel"/> class.
        /// </summary>
        public RuleLabel()
        {
            InitializeComponent();
        }
       
        /// <summary>
        /// Gets or sets the text.
        /// </summary>
        /// <value>The text.</value>
        public new string Text
        {
            // This hides Label.Text rather than overriding it, so code holding the control as
            // Label or Control reads and writes the base Text, which is not parsed for links.
            get
            {
                return _text;
            }
            set
            {
                // After a set, the getter returns the rewritten text, with each link replaced by "
                // <[><]> "; the link texts live only in _links. Assigning Text to itself turns
                // every placeholder into an empty link. A null value throws inside InitLinks.
                _text = value;
                InitLinks();
                // InitLinks runs first so the recreated window paints the parsed text.
                RecreateHandle();
            }
        }

        /// <summary>
        /// Extracts links
        /// </summary>
        private void InitLinks()
        {
            // save links
            _links.Clear();            
            // Same extraction as the list box: matches are taken in order, non-greedy and across
            // line breaks, and each becomes a space-padded placeholder that splits off as one
            // word.
            foreach (Match match in Regex.Matches(_text, "<\\[>.*?<\\]>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {                
                _links.Add(match.ToString().Replace("<[>", "").Replace("<]>", ""));
            }
            // replace links
            _text =
                Regex.Replace(_text, "<\\[>.*?<\\]>", " <[><]> ", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }

        /// <summary>
        /// Raises the <see cref="E:System.Windows.Forms.Control.Paint"></see> event.
        /// </summary>
        /// <param name="e">A <see cref="T:System.Windows.Forms.PaintEventArgs"></see> that contains the event data.</param>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);     
            // Rebuilt on every paint; link hit-testing sees only what the last paint drew.
            _linksRectangles.Clear();

            // No left margin here, unlike the list box's 20-pixel check box column.
            Point txtPoint = new Point(0, 0);
            string[] lines = _text.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            int linkIndex = 0;
            foreach (string line in lines)
            {
                // split by space
                foreach (string word in line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // if is link
                    if (word.Equals("<[><]>"))
                    {                        
                        linkIndex++;
                        // has words
                        foreach (string subWord in _links[linkIndex - 1].Split(new char[] { ' ' }))
                        {
                            Size wordSize = TextRenderer.MeasureText(e.Graphics, subWord, this.Font);
                            // if exceed border
                            if (txtPoint.X + wordSize.Width > this.Width)
                            {
                                txtPoint.Y += wordSize.Height;
                                txtPoint.X = 0;
                            }
                            // Only MiddleLeft changes drawing, by adding VerticalCenter; every
                            // other TextAlign value draws from the current point with default
                            // flags.
                            if (TextAlign == ContentAlignment.MiddleLeft)
                            {
                                TextRenderer.DrawText(e.Graphics, subWord, this.Font, txtPoint, Color.Blue, TextFormatFlags.VerticalCenter);
                            }
                            else
                            {
                                TextRenderer.DrawText(e.Graphics, subWord, this.Font, txtPoint, Color.Blue);
                            }
                            // Stored at the draw point, which is already in client coordinates.
                            // Words advance by their width less 4, so adjacent rectangles overlap
                            // by 4 pixels.
                            _linksRectangles.Add(new LinkRectangle(linkIndex-1, new Rectangle(txtPoint, wordSize)));

                            // update txtpoint
                            txtPoint.X += (wordSize.Width - 4);
                        }
                    }
                    else
                    {
                        Size wordSize = TextRenderer.MeasureText(e.Graphics, word, this.Font);
                        // if exceed border
                        if (txtPoint.X + wordSize.Width > this.Width)
                        {
                            txtPoint.Y += wordSize.Height;
                            txtPoint.X = 0;
                        }
                        if (TextAlign == ContentAlignment.MiddleLeft)
                        {
                            TextRenderer.DrawText(e.Graphics, word, this.Font, txtPoint, this.ForeColor, TextFormatFlags.VerticalCenter);
                        }
                        else
                        {
                            TextRenderer.DrawText(e.Graphics, word, this.Font, txtPoint, this.ForeColor);
                        }
                        // update txtpoint
                        txtPoint.X += (wordSize.Width - 4);
                    }
                }// foreach

                // update point
                Size measureSize = TextRenderer.MeasureText(e.Graphics, line, this.Font);
                txtPoint.X = 0;
                // X returns to 0 and Y moves by the unwrapped line height, after any wraps inside
                // the line.
                txtPoint.Y += measureSize.Height;
            }
        }

        /// <summary>
        /// Raises the <see cref="E:System.Windows.Forms.Control.MouseMove"></see> event.
        /// </summary>
        /// <param name="e">A <see cref="T:System.Windows.Forms.MouseEventArgs"></see> that contains the event data.</param>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            // determine whether on link
            this.Cursor = IsOnLink() ? Cursors.Hand : Cursors.Arrow;

            // The cursor is set before MouseMove handlers run, so they can override it.
            base.OnMouseMove(e);            
        }

        /// <summary>
        /// Determines whether [is on link].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [is on link]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsOnLink()
        {
            foreach (LinkRectangle linkRectangle in _linksRectangles)
            {
                if (linkRectangle.Rectangle.Contains(PointToClient(Cursor.Position)))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        ///     Raises the <see cref="E:System.Windows.Forms.Control.MouseClick"></see> event. 
        /// </summary>
        /// <param name="e">Provides event data for the <see cref="T:System.Windows.Forms.Control.MouseClick"></see> event, </param>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            // MouseClick handlers run before any LinkClick. A click where two word rectangles
            // overlap raises LinkClick once, for the first of them.
            base.OnMouseClick(e);
            // if is a link
            if (IsOnLink())
            {
                for (int i = 0; i < _linksRectangles.Count; i++)
                {
                    if (_linksRectangles[i].Rectangle.Contains(PointToClient(Cursor.Position)))
                    {
                        // fire item link click event
                        OnLinkClick(_linksRectangles[i].LinkIndex);
                        break;
                    }
                }                
            }
        }

        /// <summary>
        /// Releases the unmanaged resources used by the <see cref="T:System.Windows.Forms.ListControl"></see> and its child controls and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region WinForms designer
        /// <summary>
        /// required by winform designer
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
        #endregion
    }
}
