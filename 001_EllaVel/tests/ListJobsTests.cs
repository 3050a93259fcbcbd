namespace EllaVel.Tests
{
	using System.Windows.Forms;
	using Xunit;

	public class ListJobsTests
	{
		[Fact]
		public void ShowsItemsInOneColumn()
		{
			using (var frm = new Form { Width = 300, Height = 200 })
			{
				var lst = new ctlUserControlList { Dock = DockStyle.Fill };
				frm.Controls.Add(lst);
				frm.Show();
				for (int i = 0; i < 20; i++) lst.Add(new Label { Text = "Item " + i, Height = 20 });
				Application.DoEvents();
				Assert.Equal(20, lst.Items.Count);
			}
		}
	}
}
