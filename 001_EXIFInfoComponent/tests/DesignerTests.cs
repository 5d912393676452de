/*
 * Drives the reader's designer pieces without a user: AnswerEdForm hooks Application.Idle so that
 * the modal EdForm, once visible, is given a unit and closed with OK. One test invokes the
 * designer's single verb and checks that the new subject-distance units are announced through the
 * component change service with their old and new values. The other checks PropEditor's edit style
 * and that EditValue shows EdForm only when the context supplies an editor service.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using EXIFInfoComponent;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EXIFInfoComponent.Tests
{
	public class DesignerTests
	{
		// Answers the dialog that show() opens: records the units it starts on, picks choice and clicks OK.
		internal static UnitTypes AnswerEdForm(UnitTypes choice, Action show)
		{
			// An out-of-range value stays if no dialog is ever seen, so an assertion on the result
			// fails.
			UnitTypes shownOn = (UnitTypes)(-1);
			EventHandler idle = (s, e) =>
			{
				// Idle fires whenever the message queue empties, so the handler returns until an
				// EdForm is actually visible.
				EdForm f = Application.OpenForms.OfType<EdForm>().FirstOrDefault(x => x.Visible);
				if (f == null) return;
				shownOn = f.SubjectDistanceUnits;
				f.Controls.OfType<ComboBox>().Single().SelectedItem = choice;
				((Button)f.AcceptButton).PerformClick();
			};
			// ShowDialog runs its own message loop, which raises Idle while show() is still
			// blocked.
			Application.Idle += idle;
			try { show(); }
			finally { Application.Idle -= idle; }
			return shownOn;
		}

		[Fact]
		public void FormatVerbShowsEdFormAndAnnouncesTheNewUnits()
		{
			using (DesignSurface surface = new DesignSurface(typeof(Form)))
			{
				IDesignerHost host = (IDesignerHost)surface.GetService(typeof(IDesignerHost));
				EXIFReader reader = (EXIFReader)host.CreateComponent(typeof(EXIFReader), "exifReader1");
				reader.SubjectDistanceUnits = UnitTypes.Millimeters;
				ComponentChangedEventArgs changed = null;
				((IComponentChangeService)surface.GetService(typeof(IComponentChangeService))).ComponentChanged += (s, e) => changed = e;
				DesignerVerb verb = host.GetDesigner(reader).Verbs.Cast<DesignerVerb>().Single();
				Assert.Equal("Format EXIF Properties", verb.Text);

				// Returns the units the dialog opened on, Millimeters, while the handler answers
				// Feet.
				Assert.Equal(UnitTypes.Millimeters, AnswerEdForm(UnitTypes.Feet, () => verb.Invoke()));

				Assert.Equal(UnitTypes.Feet, reader.SubjectDistanceUnits);
				Assert.Same(reader, changed.Component);
				Assert.Equal("SubjectDistanceUnits", changed.Member.Name);
				Assert.Equal(UnitTypes.Millimeters, changed.OldValue);
				Assert.Equal(UnitTypes.Feet, changed.NewValue);
			}
		}

		/// <summary>
		/// Plays the property grid's context, service provider and editor service at once;
		/// GetService hands out itself only when HasEditorService is set.
		/// </summary>
		class Context : ITypeDescriptorContext, IServiceProvider, IWindowsFormsEditorService
		{
			public object Instance { get; set; }
			public bool HasEditorService;
			public IContainer Container { get { return null; } }
			public PropertyDescriptor PropertyDescriptor { get { return null; } }
			public void OnComponentChanged() { }
			public bool OnComponentChanging() { return true; }
			public object GetService(Type t) { return HasEditorService && t == typeof(IWindowsFormsEditorService) ? this : null; }
			public void CloseDropDown() { }
			public void DropDownControl(Control control) { }
			public DialogResult ShowDialog(Form dialog) { return dialog.ShowDialog(); }
		}

		[Fact]
		public void PropEditorIsModalAndSetsTheUnitsChosenInEdForm()
		{
			PropEditor editor = new PropEditor();
			EXIFReader reader = new EXIFReader();
			reader.SubjectDistanceUnits = UnitTypes.Inches;
			Context withReader = new Context { Instance = reader, HasEditorService = true };
			Assert.Equal(UITypeEditorEditStyle.Modal, editor.GetEditStyle(withReader));
			// A context with neither a reader nor an editor service gets no editor at all.
			Assert.Equal(UITypeEditorEditStyle.None, editor.GetEditStyle(new Context()));

			object edited = null;
			Assert.Equal(UnitTypes.Inches, AnswerEdForm(UnitTypes.Feet, () => edited = editor.EditValue(withReader, withReader, reader.SubjectDistanceUnits)));
			Assert.Equal(UnitTypes.Feet, edited);
			Assert.Equal(UnitTypes.Feet, reader.SubjectDistanceUnits);

			// No Idle handler is installed here, so EditValue must return without opening EdForm,
			// and the units stay Feet.
			Context noService = new Context { Instance = reader };
			editor.EditValue(noService, noService, reader.SubjectDistanceUnits);
			Assert.Equal(UnitTypes.Feet, reader.SubjectDistanceUnits);
		}
	}
}
