/*
 * Wizard control that watches its Finish button and undoes enabled-state changes raised from
 * within UpdateControlButtons.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using Crownwood.Magic.Controls;
using ZalteRex.DWizard.Helpers;

namespace ZalteRex.DWizard
{
  public class MyWizardControl : WizardControl
  {
    private bool isin;

    public MyWizardControl()
    {
      FinishButton.EnabledChanged += new EventHandler(FinishButton_EnabledChanged);
    }

    public override void OnNextClick(CancelEventArgs e)
    {
      base.OnNextClick(e);
    }

    public void UpdateControlButtons()
    {


    }
    /// <summary>
    /// Only acts when a method named UpdateControlButtons is on the current call stack; it then
    /// inverts Enabled again and pumps pending messages. Setting Enabled raises this event again,
    /// so isin stops that nested call from running the handler a second time.
    /// </summary>
    private void FinishButton_EnabledChanged(object sender, EventArgs e)
    {
      if (isin)
        return;

      isin = true; 

      System.Diagnostics.StackTrace st = new System.Diagnostics.StackTrace();

      string stackTrace = st.ToString();
      if (stackTrace.IndexOf("UpdateControlButtons") != -1)
      {

        FinishButton.Enabled = !FinishButton.Enabled;
        Application.DoEvents();
        Application.DoEvents();
        Application.DoEvents();
        Application.DoEvents();
      }

      isin = false;

    }

    private void InitializeComponent()
    {
      _panelBottom.SuspendLayout();
      this.SuspendLayout();
      _buttonCancel.CausesValidation = false;
      this.Name = "MyWizardControl";
      _panelBottom.ResumeLayout(false);
      this.ResumeLayout(false);
    }
  }

}
