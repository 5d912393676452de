using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using EXIFInfoComponent;

namespace EXIFReaderExample
{
	/// <summary>
	/// Plays a designer host's part for one picture: a PictureBox showing it and an EXIFReader on a
	/// DesignSurface, property grids for both, and a button for each of the reader's designer verbs.
	/// </summary>
	public class Program
	{
		[STAThread]
		public static void Main(string[] args)
		{
			if(args.Length != 1)
			{
				Console.Error.WriteLine("usage: EXIFReaderExample.exe picture.jpg");
				Environment.Exit(2);
			}
			DesignSurface surface = new DesignSurface(typeof(Form));
			IDesignerHost host = (IDesignerHost)surface.GetService(typeof(IDesignerHost));
			PictureBox pictureBox = (PictureBox)host.CreateComponent(typeof(PictureBox), "pictureBox1");
			pictureBox.Image = new Bitmap(args[0]);
			EXIFReader reader = (EXIFReader)host.CreateComponent(typeof(EXIFReader), "exifReader1");
			((ISelectionService)surface.GetService(typeof(ISelectionService))).SetSelectedComponents(new object[] { pictureBox });

			Form form = new Form();
			form.Text = "EXIF Reader - " + args[0];
			form.Size = new Size(900, 600);
			PropertyGrid pictureGrid = new PropertyGrid();
			pictureGrid.Dock = DockStyle.Fill;
			pictureGrid.SelectedObject = pictureBox;
			PropertyGrid readerGrid = new PropertyGrid();
			readerGrid.Dock = DockStyle.Right;
			readerGrid.Width = 300;
			readerGrid.SelectedObject = reader;
			FlowLayoutPanel verbs = new FlowLayoutPanel();
			verbs.Dock = DockStyle.Bottom;
			verbs.Height = 40;
			foreach(DesignerVerb verb in host.GetDesigner(reader).Verbs)
			{
				Button button = new Button();
				button.Text = verb.Text;
				button.AutoSize = true;
				DesignerVerb v = verb;
				button.Click += delegate { v.Invoke(); };
				verbs.Controls.Add(button);
			}
			// a changed reader changes the values that EXIFData shows
			((IComponentChangeService)surface.GetService(typeof(IComponentChangeService))).ComponentChanged += delegate
			{
				pictureGrid.Refresh();
				readerGrid.Refresh();
			};
			form.Controls.AddRange(new Control[] { pictureGrid, readerGrid, verbs });
			Application.Run(form);
		}
	}
}
