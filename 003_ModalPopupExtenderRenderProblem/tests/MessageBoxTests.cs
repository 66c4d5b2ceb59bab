/*
 * Unit-tests the MessageBox user control without a page or markup. Build puts a new instance into
 * each control-typed private field, gives it the field's name as its ID and adds it to the box's
 * Controls. Child reads those fields back by reflection. PopupShown renders the popup extender and
 * looks for its background element. The tests call Show, invoke the private click handlers
 * directly, then check which buttons are visible, what DialogResult carries and whether the popup
 * is still open.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;
using AjaxControlToolkit;
using ModalPopupExtenderRenderProblem.Dialogs;
using Xunit;

namespace ModalPopupExtenderRenderProblem.Tests
{
    public class MessageBoxTests
    {
        /// <summary>
        /// Only non-public instance members qualify: the designer fields, and the click handlers
        /// the tests reach by reflection.
        /// </summary>
        private const BindingFlags Declared = BindingFlags.Instance | BindingFlags.NonPublic;
        private static readonly string[] ButtonNames = { "OKButton", "CancelButton", "YesButton", "NoButton" };

        // The child controls, each of its designer field's type and with its name as ID, as the markup makes them.
        private static MessageBox Build()
        {
            var box = new MessageBox();
            foreach (FieldInfo field in typeof(MessageBox).GetFields(Declared).Where(f => typeof(Control).IsAssignableFrom(f.FieldType)))
            {
                // Activator needs a public parameterless constructor on every control type among
                // those fields.
                var control = (Control)Activator.CreateInstance(field.FieldType);
                control.ID = field.Name;
                field.SetValue(box, control);
                box.Controls.Add(control);
            }
            return box;
        }

        private static T Child<T>(MessageBox box, string name)
        {
            return (T)typeof(MessageBox).GetField(name, Declared).GetValue(box);
        }

        private static bool PopupShown(MessageBox box)
        {
            var html = new StringWriter();
            Child<ModalPopupExtender>(box, "MessageBoxPopupExtender").RenderControl(new HtmlTextWriter(html));
            // The extender writes an element whose id ends in _backgroundElement only while it is
            // enabled and shown, so its presence stands for an open popup.
            return html.ToString().Contains("_backgroundElement");
        }

        [Fact]
        public void ShowDisplaysExactlyTheButtonsOfEachSet()
        {
            var expected = new Dictionary<MessageBox.Buttons, string>
            {
                { MessageBox.Buttons.Ok, "OKButton" },
                { MessageBox.Buttons.OkCancel, "OKButton CancelButton" },
                { MessageBox.Buttons.Cancel, "CancelButton" },
                { MessageBox.Buttons.Yes, "YesButton" },
                { MessageBox.Buttons.YesNo, "YesButton NoButton" },
                { MessageBox.Buttons.No, "NoButton" },
                { MessageBox.Buttons.YesNoCancel, "CancelButton YesButton NoButton" }
            };
            foreach (var pair in expected)
            {
                MessageBox box = Build();
                box.Show("Caption", "Text", "hint", pair.Key);
                // Joining the visible names in ButtonNames order gives, for YesNoCancel,
                // "CancelButton YesButton NoButton". This checks both that the set's buttons are
                // shown and that no other button is.
                Assert.Equal(pair.Value, string.Join(" ", ButtonNames.Where(name => Child<Button>(box, name).Visible)));
                Assert.True(PopupShown(box));
            }
        }

        [Fact]
        public void EachButtonRaisesDialogResultWithItsNameAndTheHintThenCloses()
        {
            var handlers = new[] { "OnOkClicked", "OnCancelClicked", "OnYesClicked", "OnNoClicked", "OnCloseClicked" };
            var results = new[] { "OK", "Cancel", "Yes", "No", "Close" };
            for (int i = 0; i < handlers.Length; i++)
            {
                MessageBox box = Build();
                box.Show("Caption", "Text", "the hint", MessageBox.Buttons.YesNoCancel);
                MessageBoxEventArgs raised = null;
                // Only the last raised event is kept. If none is raised, raised stays null and the
                // next assert throws.
                box.DialogResult += (sender, e) => raised = e;
                EventArgs click = handlers[i] == "OnCloseClicked" ? new ImageClickEventArgs(1, 1) : EventArgs.Empty;
                typeof(MessageBox).GetMethod(handlers[i], Declared).Invoke(box, new object[] { box, click });
                Assert.Equal(results[i], raised.Result);
                Assert.Equal("the hint", raised.Hint);
                Assert.False(PopupShown(box));
            }
        }

        [Fact]
        public void AFollowUpMessageShownByTheHandlerStaysOpen()
        {
            MessageBox box = Build();
            box.Show("Caption", "Text");
            // The handler opens a second message from inside the DialogResult event. The box must
            // therefore not hide the popup after raising the event, and the body label then reads
            // "Next".
            box.DialogResult += (sender, e) => box.Show("Follow-up", "Next");
            typeof(MessageBox).GetMethod("OnOkClicked", Declared).Invoke(box, new object[] { box, EventArgs.Empty });
            Assert.True(PopupShown(box));
            Assert.Equal("Next", Child<Label>(box, "lbBody").Text);
        }
    }
}
