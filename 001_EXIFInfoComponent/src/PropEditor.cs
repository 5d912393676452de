using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Drawing.Design;

namespace EXIFInfoComponent
{
  /// <summary>
  /// Summary description for PropEditor.
  /// </summary>
  public class PropEditor : System.Drawing.Design.UITypeEditor
  {
    // Displays a dialog to edit the property  
    public override object EditValue(
      ITypeDescriptorContext context, 
      System.IServiceProvider provider, 
      object value)
    {
      // The editor only runs with a live component instance and a service provider; otherwise the
      // incoming value is returned unchanged.
      if (context != null && context.Instance != null && provider != null)
      {
        // Access the IWindowsFormEditorService object  
        edSvc = (IWindowsFormsEditorService)provider.GetService(
          typeof(IWindowsFormsEditorService));

        if (edSvc != null)
        {
          EXIFReader reader = (EXIFReader)context.Instance;
          // The dialog is seeded from the reader, and its chosen units are copied back after it
          // closes whether or not the user confirmed.
          EdForm f = new EdForm(reader);
          edSvc.ShowDialog(f);	// Displays the modal dialog  
          reader.SubjectDistanceUnits = value = f.SubjectDistanceUnits;
          f.Dispose();
        }
      }
      // The chosen units are handed back as well, for the property grid sets the property to what
      // the editor returns.
      return value;
    }

    public override UITypeEditorEditStyle GetEditStyle(
      ITypeDescriptorContext context)
    {
      // If we have an instance of the component,  
      // then display a modal dialog  
      if (context != null && context.Instance != null)
        return UITypeEditorEditStyle.Modal;
      else
        return base.GetEditStyle(context);
    }  

    // Declare a IWindowsFormEditorService object  
    IWindowsFormsEditorService edSvc = null;  
  }  
}
