using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace EXIFInfoComponent
{
	/// <summary>
	/// Summary description for EXIFReaderDesigner.
	/// </summary>
	public class EXIFReaderDesigner : System.ComponentModel.Design.ComponentDesigner
	{
		private void OnSelectionChanged(object sender, EventArgs e)
		{
			EXIFReader r;

			// The selected control is remembered on the reader so that later Model edits write
			// into that control's image.
			r = (EXIFReader)this.Component;

			ISelectionService s;
			s = (ISelectionService)sender;
			Control ctrl;
			// A selection that is a component but not a Control leaves no active control.
			ctrl = s.PrimarySelection as Control;

			if(ctrl != null)
				r.ActiveControl = ctrl;
			else
				r.ActiveControl = null;
		}

		public override void Initialize(IComponent component)
		{
			base.Initialize (component);
			ISelectionService s;
			s = (ISelectionService)this.GetService(typeof(ISelectionService));
			// Without the selection service the reader's active control is never set, and Model
			// edits have no target image.
			if(s != null)
				s.SelectionChanged += new EventHandler(this.OnSelectionChanged);
		}
		

		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				ISelectionService s;
				s = (ISelectionService)this.GetService(typeof(ISelectionService));
				// The handler is detached on disposal so the selection service keeps no reference
				// to a disposed designer.
				if(s != null)
					s.SelectionChanged -= new EventHandler(this.OnSelectionChanged);
			}
			base.Dispose(disposing);
		}
		public override DesignerVerbCollection Verbs 
		{
			get 
			{
				DesignerVerbCollection v;
				v  = new DesignerVerbCollection();
				v.Add(new DesignerVerb("Format EXIF Properties", new EventHandler(OnShowFormat)));
				return v;
			}
		}

		private void OnShowFormat(object sender, EventArgs e)
		{
			EXIFReader r = (EXIFReader)this.Component;

			// have to instantiate an EdForm and pass in the current FormatType...
			EdForm edf = new EdForm(r);

			// save the current items
			object OldSubjectDistanceUnits = r.SubjectDistanceUnits;

			// show the dialog
			edf.ShowDialog();
			// get reference to the ComponentChangeService
			IComponentChangeService ccs;
			ccs = (IComponentChangeService)this.GetService(typeof(IComponentChangeService));			
			PropertyDescriptor pd;
			pd = TypeDescriptor.GetProperties(typeof(EXIFReader))["SubjectDistanceUnits"];
			// Changing the property directly bypasses the designer, so the change is announced
			// before and after it to mark the form dirty and make it undoable.
			if(ccs != null)
				ccs.OnComponentChanging(r, pd);
			r.SubjectDistanceUnits = edf.SubjectDistanceUnits;
			edf.Dispose();
			
			// announce the change via the service, if it is available (should be)

			if(ccs != null)
			{
				// The old value was saved before the dialog ran, so the change service receives
				// the before and after units together.
				ccs.OnComponentChanged(r, pd, OldSubjectDistanceUnits, r.SubjectDistanceUnits);
			}
		}
	}
}
