using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Collections;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls
{
    /// <summary>
    /// Represents a chekedlistbox for rule setting
    /// </summary>
    public class RuleCheckedListBox : ListBox
    {
        #region ItemLinkEventArgs
        /// <summary>
        /// link event arg used in ItemLinkClick event
        /// </summary>
        public class ItemLinkEventArg : EventArgs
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
            /// item index
            /// </summary>
            private int _itemIndex = -1;
            /// <summary>
            /// Gets or sets the index of the item.
            /// </summary>
            /// <value>The index of the item.</value>
            public int ItemIndex
            {
                get { return _itemIndex; }
                set { _itemIndex = value; }
            }
            /// <summary>
            /// Initializes a new instance of the <see cref="ItemLinkEventArg"/> class.
            /// </summary>
            /// <param name="linkIndex">Index of the link.</param>
            /// <param name="itemIndex">Index of the item.</param>
            public ItemLinkEventArg(int linkIndex, int itemIndex)
            {
                _linkIndex = linkIndex;
                _itemIndex = itemIndex;
            }
        }
        #endregion
        // fires when link click
        /// <summary>
        /// Occurs when [item link click].
        /// </summary>
        public event EventHandler<ItemLinkEventArg> ItemLinkClick;

        #region events
        /// <summary>
        /// Handles the <see cref="E:ItemLinkClick"/> event.
        /// </summary>
        /// <param name="itemIndex">Index of the item.</param>
        /// <param name="linkIndex">Index of the link.</param>
        private void OnItemLinkClick(int itemIndex, int linkIndex)
        {            
            // ItemLinkEventArg takes the link index first, the reverse order of this method's
            // parameters.
            if (ItemLinkClick != null)
                ItemLinkClick(this, new ItemLinkEventArg(linkIndex, itemIndex));            
        }
        /// <summary>
        /// Fires when item checked changed
        /// </summary>
        public event EventHandler ItemCheckedChanged;
        #endregion

        /// <summary>
        /// save links whose forecolor is blue and display rule string
        /// </summary>
        List<LinkRectangle> _linksRectangles = new List<LinkRectangle>();
        /// <summary>
        /// Initializes a new instance of the <see cref="RuleCheckedListBox"/> class.
        /// </summary>
        public RuleCheckedListBox()
        {
            // OwnerDrawVariable makes the list call OnMeasureItem per item, so each rule gets the
            // height of its wrapped text.
            InitializeComponent();
            // 设置为Drawmode
            if (!this.DesignMode)
                this.DrawMode = DrawMode.OwnerDrawVariable;
        }

        /// <summary>
        /// The items checked
        /// </summary>
        private List<object> _checkedItems;
        /// <summary>
        /// Gets or sets the checked items.
        /// </summary>
        /// <value>The checked items.</value>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<object> CheckedItems
        {
            // Every read drops checked entries no longer in Items, so removed items lose their
            // check state. Membership uses Equals, so items that compare equal share one check
            // state.
            get
            {
                if (_checkedItems == null)
                    _checkedItems = new List<object>();
                //get rid of not existing checkeditems;
                int i = 0;
                while (i < _checkedItems.Count)
                {
                    if (!this.Items.Contains(_checkedItems[i]))
                        _checkedItems.RemoveAt(i);
                    else
                        i++;
                }

                return _checkedItems;
            }
            
        }    

        /// <summary>
        /// Raises the <see cref="E:DrawItem"/> event.
        /// </summary>
        /// <param name="e">The <see cref="System.Windows.Forms.DrawItemEventArgs"/> instance containing the event data.</param>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            if (this.DesignMode)
                return;
            // The list can ask to draw index -1, for example when it is empty; nothing is drawn
            // then.
            if (e.Index < 0 || (this.Items.Count == 0) || e.Index >= this.Items.Count)
                return;

            // The Selected bit is cleared and the background replaced, so a selected rule is
            // painted on GradientActiveCaption instead of the system highlight, keeping normal
            // text colours.
            if ((e.State & DrawItemState.Selected) == DrawItemState.Selected)
            {
                e = new DrawItemEventArgs(
                    e.Graphics,
                    e.Font,
                    e.Bounds,
                    e.Index,
                    e.State ^ DrawItemState.Selected,
                    e.ForeColor,
                    SystemColors.GradientActiveCaption);
            }

            e.DrawBackground();

            // check 
            if (GetItemCheck(e.Index))
            {
                // The check box sits 2 pixels in and is centred assuming a 14-pixel glyph: a
                // 40-pixel row puts it 13 pixels down.
                CheckBoxRenderer.DrawCheckBox(
                  e.Graphics, new Point(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height - 14) / 2),
                  System.Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal);
            }
            else
            {
                CheckBoxRenderer.DrawCheckBox(
                   e.Graphics, new Point(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height - 14) / 2),
                   System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal);
            }

            // The item's ToString is the rule text, with links marked as <[>text<]>.
            string rule = Items[e.Index].ToString();

            // save links
            List<String> links = new List<string>();
            links.Clear();
            // Link texts are collected in order. The non-greedy pattern makes "<[>a<]> or <[>b<]>"
            // two links, and Singleline lets a link span a line break. Each marker is then
            // replaced by a space-padded placeholder that splits off as its own word, and the n-th
            // placeholder drawn shows links[n-1].
            foreach (Match match in Regex.Matches(rule, "<\\[>.*?<\\]>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                links.Add(match.ToString().Replace("<[>", "").Replace("<]>", ""));
            }

            // replace links
            rule = Regex.Replace(rule, "<\\[>.*?<\\]>", " <[><]> ", RegexOptions.IgnoreCase | RegexOptions.Singleline);

            // Rectangles inside this item's bounds are replaced on each draw, so the list holds the
            // link rectangles of every painted item.
            Rectangle itemBounds = e.Bounds;
            _linksRectangles.RemoveAll(delegate(LinkRectangle r) { return r.Rectangle.IntersectsWith(itemBounds); });

            // Text starts at X 20, leaving the check box column that OnMouseClick tests with X
            // below 20.
            Point txtPoint = new Point(20, 0);
            // Only \r\n breaks lines, and empty lines are dropped.
            string[] lines = rule.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            int linkIndex = 0;
            foreach (string line in lines)
            {               
                // split by space
                foreach (string word in line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // if is link
                    if (word.Equals("<[><]>"))
                    {
                        // Counts placeholders so links[linkIndex - 1] is the text of the current
                        // one.
                        linkIndex++;
                        // has words
                        foreach (string subWord in links[linkIndex - 1].Split(new char[] { ' ' }))
                        {                            
                            // A word wraps when it would pass the control width; X then returns to
                            // 20 and Y moves down one word height. After each word X advances by
                            // the measured width less 4: a 30-pixel word moves X by 26, so
                            // neighbouring rectangles overlap by 4 pixels.
                            Size wordSize = TextRenderer.MeasureText(e.Graphics, subWord, this.Font);
                            // if exceed border
                            if (txtPoint.X + wordSize.Width > this.Width)
                            {
                                txtPoint.Y += wordSize.Height;
                                txtPoint.X = 20;
                            }
                            // Drawn 3 pixels below the item top and offset by the item bounds; the
                            // stored rectangle uses the same point, so it is in client
                            // coordinates.
                            TextRenderer.DrawText(e.Graphics, subWord, this.Font,
                                new Point(txtPoint.X + e.Bounds.X, e.Bounds.Y + txtPoint.Y + 3), Color.Blue);

                            // save link rectangle
                            _linksRectangles.Add(new LinkRectangle(linkIndex - 1, new Rectangle(new Point(txtPoint.X + e.Bounds.X, e.Bounds.Y + txtPoint.Y + 3), wordSize)));

                            // update txtpoint
                            txtPoint.X += wordSize.Width - 4;
                        }
                    }
                    else
                    {
                        Size wordSize = TextRenderer.MeasureText(e.Graphics, word, this.Font);
                        // if exceed border
                        if (txtPoint.X + wordSize.Width > this.Width)
                        {
                            txtPoint.Y += wordSize.Height;
                            txtPoint.X = 20;
                        }
                        TextRenderer.DrawText(e.Graphics, word, this.Font,
                            new Point(txtPoint.X + e.Bounds.X, e.Bounds.Y + txtPoint.Y + 3), e.ForeColor);

                        // update txtpoint
                        txtPoint.X += wordSize.Width - 4;
                    }
                }// foreach

                // update point
                Size measureSize = TextRenderer.MeasureText(e.Graphics, line, this.Font);
                // After a line, Y moves by the height of the whole line measured unwrapped, on top
                // of any wraps added inside it.
                txtPoint.X = 20;
                txtPoint.Y += measureSize.Height;
            }

            if ((e.State & DrawItemState.Selected) != 0)
            {
                // draw the focus rectangle around the text.
                ControlPaint.DrawFocusRectangle(e.Graphics, e.Bounds);
            }
        }

        /// <summary>
        /// Raises the <see cref="E:MeasureItem"/> event.
        /// </summary>
        /// <param name="e">The <see cref="System.Windows.Forms.MeasureItemEventArgs"/> instance containing the event data.</param>
        protected override void OnMeasureItem(MeasureItemEventArgs e)
        {
            if (this.DesignMode)
                return;
            // if is valid item
            if (e.Index > -1 && e.Index < Items.Count)
            {
                // Height is measured on the text with only the marker tokens removed, wrapped at
                // the control width, plus 6 pixels: a measured 31.7 becomes 37.
                string rule = Items[e.Index].ToString().Replace("<[>", "").Replace("<]>", "");
              
                 SizeF size = e.Graphics.MeasureString(
                    rule, this.Font, this.Width);
                 e.ItemHeight = (int)size.Height + 6;
                 e.ItemWidth = this.Width;
             }
            // Called after the sizes are set, so MeasureItem handlers see them and can change
            // them.
            base.OnMeasureItem(e);
        }

        /// <summary>
        /// Raises the <see cref="E:MouseMove"/> event.
        /// </summary>
        /// <param name="e">A <see cref="System.Windows.Forms.MouseEventArgs"/> that contains the event data.</param>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (this.DesignMode)
                return;
            // Handlers run before the cursor is updated; the hand shows over any rectangle stored
            // by the last OnDrawItem.
            base.OnMouseMove(e);
            // determine whether on link
            this.Cursor = IsOnLink() ? Cursors.Hand : Cursors.Arrow;
        }

        #region public
        /// <summary>
        /// Sets the item check.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <param name="check">if set to <c>true</c> [check].</param>
        public void SetItemCheck(int index, bool check)
        {
            // if exists
            if (CheckedItems.Contains(this.Items[index]) && !check)
                CheckedItems.Remove(this.Items[index]);
            // if not exists
            if (!CheckedItems.Contains(this.Items[index]) && check)
                CheckedItems.Add(this.Items[index]);

            // Raised even when the state did not change. An index outside the list throws from
            // Items[index] above.
            this.OnSelectedValueChanged(EventArgs.Empty);
        }
      
        /// <summary>
        /// Gets the item check.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns></returns>
        public bool GetItemCheck(int index)
        {
            // Goes through CheckedItems, so each call also prunes entries no longer in Items.
            return CheckedItems.Contains(this.Items[index]);
        }
        #endregion
        #region override
        // when click, invoke ItemChecked event
        /// <summary>
        /// Raises the <see cref="E:System.Windows.Forms.Control.MouseClick"></see> event.
        /// </summary>
        /// <param name="e">A <see cref="T:System.Windows.Forms.MouseEventArgs"></see> that contains the event data.</param>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (this.DesignMode)
                return;
            // determines which item is been clicked, we have to check on bounding rectangle of each item
            for (int i = 0; i < Items.Count; i++)
            {
                // Items have different heights, so each item rectangle is hit-tested. A click at X
                // below 20 toggles the check box, redraws the row at once and raises
                // ItemCheckedChanged; the same click can still hit a link.
                if (GetItemRectangle(i).Contains(e.Location))
                {
                    // if click on check box area, then check it
                    if (e.Location.X < 20)
                    {
                        // invert checked status
                        SetItemCheck(i, !GetItemCheck(i));                        

                        // set te drawitemstate - based on it we will draw the items as checked/uncheked
                        OnDrawItem(new DrawItemEventArgs(CreateGraphics(), this.Font, GetItemRectangle(i), i, DrawItemState.Selected));                     
                        // fire item checked event
                        if (ItemCheckedChanged != null)
                            ItemCheckedChanged(this, EventArgs.Empty);
                    }

                    // item link
                    for (int j = 0; j < _linksRectangles.Count; j++)
                    {
                        // Tested against the current cursor position rather than e.Location, and
                        // against the stored rectangles of painted items; the event reports item
                        // i with the link whose rectangle contains the cursor. Where rectangles of
                        // adjacent words overlap, one click raises the event once, for the first.
                        if (_linksRectangles[j].Rectangle.Contains(PointToClient(Cursor.Position)))
                        {
                            // fire item link click event
                            OnItemLinkClick(i, _linksRectangles[j].LinkIndex);
                            break;
                        }
                    }
                }                
            }            
        }

        /// <summary>
        /// Raises the <see cref="E:System.Windows.Forms.ListControl.SelectedIndexChanged"></see> event.
        /// </summary>
        /// <param name="e">An <see cref="T:System.EventArgs"></see> that contains the event data.</param>
        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            base.OnSelectedIndexChanged(e);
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
        #endregion

        /// <summary>
        /// Determines whether [is on link].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [is on link]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsOnLink()
        {
            // True when the cursor is inside any rectangle stored by the last draw.
            foreach (LinkRectangle linkRectangle in _linksRectangles)
            {
                if (linkRectangle.Rectangle.Contains(PointToClient(Cursor.Position)))
                {
                    return true;
                }
            }
            return false;
        }

        #region WinForms Designer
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
