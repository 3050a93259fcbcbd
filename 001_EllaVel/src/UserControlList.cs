/*
 * Shows a list of child controls in a panel, placing only the slice that fits, starting at a top
 * item, with a scroll bar that steps one row of items (vertical) or one column (horizontal) at a
 * time. The full list lives in the item list; Rebuild lays out the visible slice and drops every
 * other control from the panel, and it reruns on size, visibility, orientation, comparer and
 * membership changes. A nested BeginUpdate/EndUpdate counter holds back layout and selection until
 * the last EndUpdate. Click handlers are wired into each item and all its descendants, and
 * SelectControl maps a clicked control to its item, scrolls it into view and raises the deselect
 * and select events.
 */
namespace EllaVel
{
	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Drawing;
	using System.Windows.Forms;

	/// <summary>
	/// Subscribers get the control concerned; the deselect event is raised with the previous
	/// selection, which may be null.
	/// </summary>
	public delegate void evControlSelected(System.Windows.Forms.Control Control);
	public delegate void evControlDeselected(System.Windows.Forms.Control Control);

	public class ctlUserControlList : UserControl
	{
		private System.ComponentModel.IContainer components = null;

		private System.Windows.Forms.VScrollBar vScrollBar;
		private System.Windows.Forms.Panel panelControls;
		private System.Windows.Forms.HScrollBar hScrollBar;

		/// <summary>
		/// All items in display order, sorted by the comparer when one is set; the panel only ever
		/// holds the visible part of them.
		/// </summary>
		private System.Collections.Generic.List<System.Windows.Forms.Control> m_loctlItems = new System.Collections.Generic.List<Control>();
		/// <summary>
		/// Index of the first shown item, kept at the start of a row (vertical) or column
		/// (horizontal).
		/// </summary>
		private int m_iTopItem = 0;
		/// <summary>
		/// Nesting depth of BeginUpdate calls; while above zero, Rebuild only clears the panel for
		/// an empty list and SelectControl does nothing.
		/// </summary>
		private int m_iUpdating = 0;
		/// <summary>
		/// Items per row in vertical mode, set by Rebuild; the scroll handlers multiply the bar
		/// value by it to get the top item.
		/// </summary>
		private int m_iCols = 1;
		/// <summary>
		/// Items per column in horizontal mode, the counterpart of the column count.
		/// </summary>
		private int m_iRows = 1;

		private System.Collections.Generic.IComparer<Control> m_IComparer = null;
		private System.Windows.Forms.Control m_ctlSelected = null;
		private bool m_bAdaptControlWidth = true;
		private bool m_bAdaptControlHeight = false;

		public ctlUserControlList()
		{
			InitializeComponent();
			vScrollBar.Minimum = 0;
			Rebuild();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
				components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.vScrollBar = new System.Windows.Forms.VScrollBar();
			this.panelControls = new System.Windows.Forms.Panel();
			this.hScrollBar = new System.Windows.Forms.HScrollBar();
			this.SuspendLayout();
			// 
			// vScrollBar
			// 
			this.vScrollBar.Dock = System.Windows.Forms.DockStyle.Right;
			this.vScrollBar.LargeChange = 1;
			this.vScrollBar.Location = new System.Drawing.Point(402, 0);
			this.vScrollBar.Name = "vScrollBar";
			this.vScrollBar.Size = new System.Drawing.Size(17, 332);
			this.vScrollBar.TabIndex = 0;
			this.vScrollBar.Scroll += new System.Windows.Forms.ScrollEventHandler(this.vScrollBar_Scroll);
			// 
			// panelControls
			// 
			this.panelControls.BackColor = System.Drawing.Color.Transparent;
			this.panelControls.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panelControls.Location = new System.Drawing.Point(0, 0);
			this.panelControls.Name = "panelControls";
			this.panelControls.Size = new System.Drawing.Size(402, 315);
			this.panelControls.TabIndex = 1;
			// 
			// hScrollBar
			// 
			this.hScrollBar.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.hScrollBar.LargeChange = 1;
			this.hScrollBar.Location = new System.Drawing.Point(0, 315);
			this.hScrollBar.Name = "hScrollBar";
			this.hScrollBar.Size = new System.Drawing.Size(402, 17);
			this.hScrollBar.TabIndex = 2;
			this.hScrollBar.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hScrollBar_Scroll);
			// 
			// ctlUserControlList
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.panelControls);
			this.Controls.Add(this.hScrollBar);
			this.Controls.Add(this.vScrollBar);
			this.Name = "UserControlList";
			this.Size = new System.Drawing.Size(419, 332);
			this.ResumeLayout(false);
		}

		public event evControlSelected OnControlSelected;
		public event evControlDeselected OnControlDeselected;

		public enum eOrientation { Vertical, Horizontal }

		private eOrientation m_eorientation = eOrientation.Vertical;

		public eOrientation Orientation
		{
			get
			{
				return m_eorientation;
			}
			set
			{
				// Every item is moved back to the origin before Rebuild places the ones that fit.
				m_eorientation = value;
				panelControls.SuspendLayout();
				foreach(var C in m_loctlItems)
					C.Left = C.Top = 0;
				panelControls.ResumeLayout();
				Rebuild();
			}
		}

		/// <summary>
		/// This is the live list, so changes made through it skip the click wiring, sorting and
		/// Rebuild that Add and Remove perform.
		/// </summary>
		public System.Collections.Generic.List<Control> Items { get { return m_loctlItems; } }

		/// <summary>
		/// When true, items stretch to the panel width in a single column; when false, the column
		/// count comes from the first item's width. Setting it does not rebuild.
		/// </summary>
		public bool AdaptControlWidth
		{
			get
			{
				return m_bAdaptControlWidth;
			}
			set
			{
				m_bAdaptControlWidth = value;
			}
		}

		public bool AdaptControlHeight
		{
			get
			{
				return m_bAdaptControlHeight;
			}
			set
			{
				m_bAdaptControlHeight = value;
			}
		}

		public Control CurrentSelected
		{
			get
			{
				return m_ctlSelected;
			}
			set
			{
				SelectControl(value);
			}
		}

		public System.Collections.Generic.IComparer<Control> Comparer
		{
			get
			{
				return m_IComparer;
			}
			set
			{
				// Setting a comparer re-sorts the existing items at once, and Add, Remove and
				// RemoveAt sort again after each change.
				m_IComparer = value;
				if (m_IComparer != null)
					m_loctlItems.Sort(m_IComparer);
				Rebuild();
			}
		}

		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged(e);
			Rebuild();
		}

		protected override void OnVisibleChanged(EventArgs e)
		{
			base.OnVisibleChanged(e);
			Rebuild();
		}

		/// <summary>
		/// Calls must be paired with EndUpdate; Add during an update neither selects nor lays out
		/// the new item.
		/// </summary>
		public void BeginUpdate()
		{
			m_iUpdating++;
		}

		public void EndUpdate()
		{
			m_iUpdating--;
			if (m_iUpdating == 0)
				Rebuild();
		}

		public void Add(System.Windows.Forms.Control Control)
		{
			// Outside an update, selecting the new item scrolls to it and rebuilds, because it is
			// not yet in the panel.
			m_loctlItems.Add(Control);
			AttachClickEvents(Control);
			if (m_IComparer != null)
				m_loctlItems.Sort(m_IComparer);
			if (m_iUpdating == 0)
				SelectControl(Control);
		}

		public void Remove(System.Windows.Forms.Control Control)
		{
			DetachClickEvents(Control);
			m_loctlItems.Remove(Control);
			if (m_IComparer != null)
				m_loctlItems.Sort(m_IComparer);
			// Rebuild clears the selection if it was this control and takes it out of the panel.
			Rebuild();
		}

		public void RemoveAt(int Index)
		{
			DetachClickEvents(m_loctlItems[Index]);
			m_loctlItems.RemoveAt(Index);
			if (m_IComparer != null)
				m_loctlItems.Sort(m_IComparer);
			Rebuild();
		}

		public void Clear()
		{
			// RemoveAllItems already empties the list by index; the panel is cleared once the
			// count reaches zero.
			RemoveAllItems();
			m_loctlItems.Clear();
			Rebuild();
		}

		public void Rebuild()
		{
			int iYoffset, iXoffset, iN;

			// Done before the update check so an emptied list leaves no stale controls in the
			// panel even during an update.
			if (m_loctlItems.Count == 0)
				panelControls.Controls.Clear();
			if (m_iUpdating > 0)
				return;
			// After Remove, RemoveAt or Clear: the top item stays in the list, a removed selection is deselected.
			if (m_iTopItem >= m_loctlItems.Count)
				m_iTopItem = Math.Max(0, m_loctlItems.Count - 1);
			if (m_ctlSelected != null && !m_loctlItems.Contains(m_ctlSelected))
				SelectControl(null);
			// Hidden or zero-sized, nothing is laid out; the size and visibility overrides call
			// Rebuild again later.
			if (!this.Visible || panelControls.Width < 1 || panelControls.Height < 1)
				return;

			panelControls.SuspendLayout();

			if (m_eorientation == eOrientation.Vertical)
			{
				hScrollBar.Visible = false;
				vScrollBar.Visible = true;
				this.HScroll = false;
				this.VScroll = false;

				m_iCols = 1;
				if (!m_bAdaptControlWidth)
					m_iCols = m_loctlItems.Count > 0 ? panelControls.Width / m_loctlItems[0].Width : 1;
				if (m_iCols < 1)
					m_iCols = 1;
				// One scroll step per row, a partly filled last row included, e.g. 10 items in 3 columns give Maximum 3.
				vScrollBar.Maximum = m_loctlItems.Count > 0 ? ((m_loctlItems.Count + m_iCols - 1) / m_iCols) - 1 : 0;
				// The top item starts a row (the column count may have changed) and the bar shows that row.
				m_iTopItem -= m_iTopItem % m_iCols;
				vScrollBar.Value = Math.Min(m_iTopItem / m_iCols, vScrollBar.Maximum);

				// loop through items, setting locations and sizes
				iYoffset = 0;
				iN = m_iTopItem;
				System.Collections.Generic.List<int> Added = new System.Collections.Generic.List<int>();
				// Fills rows from the top item; after the last column the row offset grows by that
				// item's height, so with 3 columns items 0 to 2 share y 0. It stops past the
				// control's height or at the list's end.
				for (int iCol = 1; iYoffset < this.Height && iN < m_loctlItems.Count;)
				{
					Added.Add(iN);
					Control Ctl = m_loctlItems[iN];
					Ctl.Location = new Point((iCol - 1) * Ctl.Width, iYoffset);
					if (m_bAdaptControlWidth)
						Ctl.Width = panelControls.Width;
					if(Ctl.Parent != panelControls)
						panelControls.Controls.Add(Ctl);
					if (iCol < m_iCols)
						iCol++;
					else
					{
						iCol = 1;
						iYoffset += Ctl.Height;
					}

					iN++;
				}

				// Remove all unused items from the Panel.
				for (int iX = panelControls.Controls.Count - 1; iX >= 0; iX--)
				{
					bool bFound = false;
					for (int iN2 = 0; iN2 < Added.Count; iN2++)
						if (panelControls.Controls[iX].Equals(m_loctlItems[Added[iN2]]))
						{
							bFound = true;
						}
					if (!bFound)
					{
						panelControls.Controls.Remove(panelControls.Controls[iX]);
					}
				}
			}
			else
			{
				vScrollBar.Visible = false;
				hScrollBar.Visible = true;
				this.HScroll = false;
				this.VScroll = false;

				m_iRows = 1;
				if (!m_bAdaptControlHeight)
					m_iRows = m_loctlItems.Count > 0 ? panelControls.Height / m_loctlItems[0].Height : 1;
				if (m_iRows < 1)
					m_iRows = 1;
				hScrollBar.Maximum = m_loctlItems.Count > 0 ? ((m_loctlItems.Count + m_iRows - 1) / m_iRows) - 1 : 0;
				m_iTopItem -= m_iTopItem % m_iRows;
				hScrollBar.Value = Math.Min(m_iTopItem / m_iRows, hScrollBar.Maximum);

				// loop through items, setting locations and sizes
				iXoffset = 0;
				iN = m_iTopItem;
				// Unlike the vertical path, the panel is emptied and the visible items are added
				// again on each rebuild.
				panelControls.Controls.Clear();
				for (int iRow = 1; iXoffset < this.Width && iN < m_loctlItems.Count; )
				{
					Control Ctl = m_loctlItems[iN];
					Ctl.Location = new Point(iXoffset, (iRow - 1) * Ctl.Height);
					if (m_bAdaptControlHeight)
						Ctl.Height = panelControls.Height;
					if (Ctl.Parent != panelControls)
						panelControls.Controls.Add(Ctl);
					Ctl.BringToFront();
					if (iRow < m_iRows)
						iRow++;
					else
					{
						iRow = 1;
						iXoffset += Ctl.Width;
					}

					iN++;
				}
			}

			panelControls.ResumeLayout();

		}

		private void vScrollBar_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e)
		{
			// The bar value counts rows, so value 2 with 3 columns gives top item 6; an index
			// outside the list is stored but not laid out.
			if (m_iTopItem == e.NewValue * m_iCols) return;
			m_iTopItem = e.NewValue * m_iCols;
			if (m_iTopItem > -1 && m_iTopItem < m_loctlItems.Count)
				Rebuild();
		}

		private void hScrollBar_Scroll(object sender, ScrollEventArgs e)
		{
			if (m_iTopItem == e.NewValue * m_iRows) return;
			m_iTopItem = e.NewValue * m_iRows;
			if (m_iTopItem > -1 && m_iTopItem < m_loctlItems.Count)
				Rebuild();
		}

		/// <summary>
		/// Nested children get the handler too, so a click anywhere inside an item reaches
		/// SelectControl, which walks up to the item.
		/// </summary>
		private void AttachClickEvents(System.Windows.Forms.Control Control)
		{
			Control.Click += Control_Click;
			if (Control.Controls != null)
				foreach (Control C in Control.Controls)
					AttachClickEvents(C);
		}

		private void DetachClickEvents(System.Windows.Forms.Control Control)
		{
			Control.Click -= Control_Click;
			if (Control.Controls != null)
				foreach (Control C in Control.Controls)
					DetachClickEvents(C);
		}

		private void RemoveAllItems()
		{
			// The update bracket stops each RemoveAt from rebuilding; EndUpdate rebuilds once at
			// the end.
			BeginUpdate();
			while (m_loctlItems.Count > 0)
				RemoveAt(0);
			EndUpdate();
		}

		private void Control_Click(object sender, EventArgs e)
		{
			SelectControl(sender as System.Windows.Forms.Control);
		}

		public void SelectControl(System.Windows.Forms.Control C)
		{
			if (m_iUpdating > 0)
				return;
			// Raised on every call outside an update, even when the selection is unchanged or
			// null.
			if (OnControlDeselected != null)
				OnControlDeselected(m_ctlSelected);
			if (C != null)
			{
				// A control that is neither an item nor inside one ends up null here, so the
				// select event gets null and the selection is cleared.
				while (C != null && !m_loctlItems.Contains(C))
					C = C.Parent;
				if (C != null)
				{
					int iN = m_loctlItems.IndexOf(C);
					// Scroll steps are rows (columns when horizontal), so the top item starts one.
					bool bVert = m_eorientation == eOrientation.Vertical;
					int iStep = bVert ? m_iCols : m_iRows;
					// An item cut off at the panel's edge is brought wholly into view too.
					if (!panelControls.Contains(C) || C.Bottom > panelControls.Height || C.Right > panelControls.Width)
					{
						if (m_iTopItem > iN)
							m_iTopItem = iN;
						else
						{
							// Walks back from the item row by row, summing heights (widths when horizontal)
							// while they fit in the panel, so the item ends up in the last visible row, or in the top
							// row when it alone does not fit. With 50 high items, a 120 high panel and iN 5, the top
							// item becomes 4.
							int iY = 0;
							m_iTopItem = iN;
							while (m_iTopItem >= 0 && iY + (bVert ? m_loctlItems[m_iTopItem].Height : m_loctlItems[m_iTopItem].Width) <= (bVert ? panelControls.Height : panelControls.Width))
							{
								iY += bVert ? m_loctlItems[m_iTopItem].Height : m_loctlItems[m_iTopItem].Width;
								m_iTopItem -= iStep;
							}
							m_iTopItem = Math.Min(m_iTopItem + iStep, iN);
						}
						m_iTopItem -= m_iTopItem % iStep;
						Rebuild();
					}
					// Keeps the bar in step with the top item after the scroll above.
					if (m_iTopItem / iStep <= (bVert ? vScrollBar.Maximum : hScrollBar.Maximum))
					{
						if (bVert) vScrollBar.Value = m_iTopItem / iStep; else hScrollBar.Value = m_iTopItem / iStep;
					}
				}
                
				if (OnControlSelected != null)
					OnControlSelected(C);
			}
			// Stored even when null, which is how Rebuild clears a removed selection.
			m_ctlSelected = C;
		}
	}
}
