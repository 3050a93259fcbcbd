namespace EllaVelExample
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Windows.Forms;
	using EllaVel;

	/// <summary>
	/// Example host of ctlUserControlList: 40 small items (a panel with a label), the selection and
	/// deselection events shown in the status line, buttons for the list's jobs.
	/// Keys: Del removes the selected item, Esc clears the list, Home / End select the first / last item.
	/// </summary>
	public class frmEllaVelExample : Form
	{
		private ctlUserControlList m_ctlList = new ctlUserControlList();
		private Label m_lblEvents = new Label();
		private int m_iNext = 0;

		[STAThread]
		public static void Main()
		{
			Application.Run(new frmEllaVelExample());
		}

		public frmEllaVelExample()
		{
			this.Text = "EllaVel example";
			this.Size = new Size(520, 420);
			this.KeyPreview = true;
			this.KeyDown += frmEllaVelExample_KeyDown;

			FlowLayoutPanel pnlButtons = new FlowLayoutPanel();
			pnlButtons.Dock = DockStyle.Top;
			pnlButtons.Height = 60;
			AddButton(pnlButtons, "Remove", delegate { if (m_ctlList.CurrentSelected != null) m_ctlList.Remove(m_ctlList.CurrentSelected); });
			AddButton(pnlButtons, "Clear", delegate { m_ctlList.Clear(); });
			AddButton(pnlButtons, "Fill", delegate { Fill(); });
			AddButton(pnlButtons, "Sort", delegate { m_ctlList.Comparer = new cDescending(); });
			AddButton(pnlButtons, "Columns", delegate
			{
				// Several columns need the items' own width back (the one-column layout stretched them).
				m_ctlList.AdaptControlWidth = !m_ctlList.AdaptControlWidth;
				foreach (Control ctl in m_ctlList.Items)
					ctl.Width = 110;
				m_ctlList.Rebuild();
			});
			AddButton(pnlButtons, "Orientation", delegate
			{
				m_ctlList.Orientation = m_ctlList.Orientation == ctlUserControlList.eOrientation.Vertical ? ctlUserControlList.eOrientation.Horizontal : ctlUserControlList.eOrientation.Vertical;
			});
			AddButton(pnlButtons, "First", delegate { SelectAt(0); });
			AddButton(pnlButtons, "Last", delegate { SelectAt(m_ctlList.Items.Count - 1); });

			m_lblEvents.Dock = DockStyle.Bottom;
			m_lblEvents.Height = 20;
			m_lblEvents.Text = "-";

			m_ctlList.Dock = DockStyle.Fill;
			m_ctlList.OnControlSelected += m_ctlList_OnControlSelected;
			m_ctlList.OnControlDeselected += m_ctlList_OnControlDeselected;

			this.Controls.Add(m_ctlList);
			this.Controls.Add(pnlButtons);
			this.Controls.Add(m_lblEvents);

			// The list is filled before the form is shown, as a host usually does.
			Fill();
		}

		private void AddButton(Control ctlParent, string sText, EventHandler evClick)
		{
			Button btn = new Button();
			btn.Text = sText;
			btn.AutoSize = true;
			btn.Click += evClick;
			ctlParent.Controls.Add(btn);
		}

		private void Fill()
		{
			m_ctlList.BeginUpdate();
			for (int i = 0; i < 40; i++)
			{
				Panel pnl = new Panel();
				pnl.Size = new Size(110, 30);
				pnl.BorderStyle = BorderStyle.FixedSingle;
				pnl.BackColor = Color.White;
				pnl.Tag = m_iNext;
				Label lbl = new Label();
				lbl.Text = "Item " + m_iNext.ToString("00");
				lbl.Dock = DockStyle.Fill;
				pnl.Controls.Add(lbl);
				m_ctlList.Add(pnl);
				m_iNext++;
			}
			m_ctlList.EndUpdate();
		}

		private void SelectAt(int iIdx)
		{
			if (iIdx >= 0 && iIdx < m_ctlList.Items.Count)
				m_ctlList.SelectControl(m_ctlList.Items[iIdx]);
		}

		private void m_ctlList_OnControlSelected(Control ctl)
		{
			if (ctl != null)
				ctl.BackColor = Color.LightSkyBlue;
			m_lblEvents.Text = "Selected " + ItemName(ctl) + ", " + m_lblEvents.Text.Split(',')[0];
		}

		private void m_ctlList_OnControlDeselected(Control ctl)
		{
			if (ctl != null)
				ctl.BackColor = Color.White;
			m_lblEvents.Text = "Deselected " + ItemName(ctl);
		}

		private static string ItemName(Control ctl)
		{
			return ctl == null ? "(none)" : ctl.Controls[0].Text;
		}

		private void frmEllaVelExample_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.KeyCode == Keys.Delete && m_ctlList.CurrentSelected != null)
				m_ctlList.Remove(m_ctlList.CurrentSelected);
			else if (e.KeyCode == Keys.Escape)
				m_ctlList.Clear();
			else if (e.KeyCode == Keys.Home)
				SelectAt(0);
			else if (e.KeyCode == Keys.End)
				SelectAt(m_ctlList.Items.Count - 1);
		}

		/// <summary>
		/// Orders the items by descending number (the number is in the item's Tag).
		/// </summary>
		private class cDescending : IComparer<Control>
		{
			public int Compare(Control a, Control b)
			{
				return ((int)b.Tag).CompareTo((int)a.Tag);
			}
		}
	}
}
