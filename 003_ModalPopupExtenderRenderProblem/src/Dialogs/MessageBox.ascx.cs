/*
 * A reusable message-box user control. Show fills the caption and body labels and keeps a
 * caller-chosen hint in a hidden field so it survives the postback. It shows only the OK, Cancel,
 * Yes and No buttons that the Buttons value calls for, then opens the dialog. When the
 * ModalPopupExtender is enabled it opens and closes the dialog; otherwise the panel's Visible flag
 * is toggled. Each button click passes its result name to SignalDialogresult, which closes the
 * dialog and raises DialogResult with the stored hint, so the page can tell which prompt was
 * answered.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ModalPopupExtenderRenderProblem.Dialogs
{
    public delegate void MessageBoxEventHandler(object sender, MessageBoxEventArgs e);
    public partial class MessageBox : System.Web.UI.UserControl
    {
        /// <summary>
        /// Each value picks a set of buttons; for example, YesNoCancel shows Cancel, Yes and No but
        /// not OK.
        /// </summary>
        public enum Buttons { Ok, OkCancel, Cancel, Yes, YesNo, No, YesNoCancel };
        public event MessageBoxEventHandler DialogResult;

        protected void Page_Load(object sender, EventArgs e)
        {
            
        }


        /// <summary>
        /// Read from the hidden field, so on a postback it returns the hint the last Show stored.
        /// </summary>
        public string Hint
        {
            get { return _Hint.Value; }
        }
        public void Show(string caption, string message, string hint = "", Buttons buttons = Buttons.Ok)
        {
            _Hint.Value = hint;
            lbHeader.Text = caption;
            lbBody.Text = message;
            // A button is visible only when buttons is in its list; Ok shows OK alone, and Cancel
            // shows Cancel alone.
            OKButton.Visible = new Buttons[] { Buttons.Ok, Buttons.OkCancel }.Contains(buttons);
            CancelButton.Visible = new Buttons[] { Buttons.Cancel, Buttons.YesNoCancel, Buttons.OkCancel }.Contains(buttons);
            YesButton.Visible = new Buttons[] { Buttons.Yes, Buttons.YesNo, Buttons.YesNoCancel }.Contains(buttons);
            NoButton.Visible = new Buttons[] { Buttons.YesNo, Buttons.No, Buttons.YesNoCancel }.Contains(buttons);

            // With the extender enabled, it displays the panel as a modal popup; otherwise the
            // panel is simply made visible for this response.
            if (MessageBoxPopupExtender.Enabled)
            {
                MessageBoxPopupExtender.Show();
            }
            else
            {
                MessageBoxPanel.Visible = true;
            }
        }
        /// <summary>
        /// Runs the same steps as the overload above, but every argument must be given.
        /// </summary>
        public void Show(string caption, string message, string hint, object data, Buttons buttons)
        {
            _Hint.Value = hint;
            lbHeader.Text = caption;
            lbBody.Text = message;
            OKButton.Visible = new Buttons[] { Buttons.Ok, Buttons.OkCancel }.Contains(buttons);
            CancelButton.Visible = new Buttons[] { Buttons.Cancel, Buttons.YesNoCancel, Buttons.OkCancel }.Contains(buttons);
            YesButton.Visible = new Buttons[] { Buttons.Yes, Buttons.YesNo, Buttons.YesNoCancel }.Contains(buttons);
            NoButton.Visible = new Buttons[] { Buttons.YesNo, Buttons.No, Buttons.YesNoCancel }.Contains(buttons);

            if (MessageBoxPopupExtender.Enabled)
            {
                MessageBoxPopupExtender.Show();
            }
            else
            {
                MessageBoxPanel.Visible = true;
            }
        }

        /// <summary>
        /// The close image reports "Close", whichever Buttons value the dialog was opened with.
        /// </summary>
        protected void OnCloseClicked(object sender, ImageClickEventArgs e)
        {
            SignalDialogresult("Close");
        }
        protected void OnOkClicked(object sender, EventArgs e)
        {
            SignalDialogresult("OK");
        }
        protected void OnCancelClicked(object sender, EventArgs e)
        {
            SignalDialogresult("Cancel");
        }
        protected void OnYesClicked(object sender, EventArgs e)
        {
            SignalDialogresult("Yes");
        }
        protected void OnNoClicked(object sender, EventArgs e)
        {
            SignalDialogresult("No");
        }
        /// <summary>
        /// Closes the dialog in the same way it was opened, then raises DialogResult with the hint
        /// and the result name. The event runs after the close, so handlers may call Show again.
        /// </summary>
        private void SignalDialogresult(string result)
        {
            if (MessageBoxPopupExtender.Enabled)
            {
                MessageBoxPopupExtender.Hide();
            }
            else
            {
                MessageBoxPanel.Visible = false;
            }
            // With no subscribers the dialog still closes, but no result is reported.
            if (DialogResult != null)
            {
                MessageBoxEventArgs args = new MessageBoxEventArgs();
                args.Hint = Hint;
                args.Result = result;
                DialogResult(this, args);
            }
        }
    }
    /// <summary>
    /// SignalDialogresult fills only Hint and Result.
    /// </summary>
    public class MessageBoxEventArgs: EventArgs
    {
        public string Hint { set; get; }
        public string Result { set; get; }
        public object Parameters { set; get; }
    }
}
