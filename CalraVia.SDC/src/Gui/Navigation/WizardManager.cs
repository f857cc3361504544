/*
 * Builds a wizard bar from two flow panels: an inner toolbar docked left and a step bar docked
 * right. Each of the ten buttons, made by AddButton, re-raises one public event on click, labelled
 * from the text table. Callers then drive the state through the setters: SetStepLabel sets the
 * counter text, the three SetBtn methods handle the step buttons, and the inner setters handle the
 * toolbar, where a null argument leaves a button unchanged. The inner toolbar stays hidden until
 * SetInnerButtonBarVisiblity(true) is called.
 */
using System;
using System.Windows.Forms;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Gui.Navigation
{
    /// <summary>
    /// Wizard bar of the steps: Home, Back and Next with the "n of N" label on the right, and on the
    /// left the inner toolbar that drives the project editor of the step.
    /// </summary>
    public class WizardManager : UserControl
    {
        /// <summary>
        /// Each event belongs to one button. A click that finds no subscriber does nothing.
        /// </summary>
        public event EventHandler BTNBackClick;
        public event EventHandler BTNHomeClick;
        public event EventHandler BTNNextClick;
        public event EventHandler BTNInnerBackClick;
        public event EventHandler BTNInnerNextClick;
        public event EventHandler BTNInnerMoveUpClick;
        public event EventHandler BTNInnerMoveDownClick;
        public event EventHandler BTNInnerCutClick;
        public event EventHandler BTNInnerCopyClick;
        public event EventHandler BTNInnerPasteClick;

        private FlowLayoutPanel _innerBar;
        private FlowLayoutPanel _stepBar;
        private Label _lblStep;
        private Button _btnHome;
        private Button _btnBack;
        private Button _btnNext;
        private Button _btnInnerBack;
        private Button _btnInnerNext;
        private Button _btnInnerMoveUp;
        private Button _btnInnerMoveDown;
        private Button _btnInnerCut;
        private Button _btnInnerCopy;
        private Button _btnInnerPaste;

        public WizardManager()
        {
            _innerBar = new FlowLayoutPanel();
            _innerBar.Dock = DockStyle.Left;
            _innerBar.AutoSize = true;
            // Starts hidden, so a step that needs no project editor shows only the step bar.
            _innerBar.Visible = false;
            // Each lambda returns the event's current delegate rather than its value now. While
            // the constructor runs no handler can have subscribed yet, so passing the event itself
            // would always hand AddButton null.
            _btnInnerBack = AddButton(_innerBar, "btnInnerBack", "wizard.InnerBack", () => BTNInnerBackClick);
            _btnInnerNext = AddButton(_innerBar, "btnInnerNext", "wizard.InnerNext", () => BTNInnerNextClick);
            _btnInnerMoveUp = AddButton(_innerBar, "btnInnerMoveUp", "wizard.InnerMoveUp", () => BTNInnerMoveUpClick);
            _btnInnerMoveDown = AddButton(_innerBar, "btnInnerMoveDown", "wizard.InnerMoveDown", () => BTNInnerMoveDownClick);
            _btnInnerCut = AddButton(_innerBar, "btnInnerCut", "wizard.InnerCut", () => BTNInnerCutClick);
            _btnInnerCopy = AddButton(_innerBar, "btnInnerCopy", "wizard.InnerCopy", () => BTNInnerCopyClick);
            _btnInnerPaste = AddButton(_innerBar, "btnInnerPaste", "wizard.InnerPaste", () => BTNInnerPasteClick);

            // right to left: Next is the rightmost button
            _stepBar = new FlowLayoutPanel();
            _stepBar.Dock = DockStyle.Right;
            _stepBar.AutoSize = true;
            _stepBar.FlowDirection = FlowDirection.RightToLeft;
            _btnNext = AddButton(_stepBar, "btnNext", "wizard.Next", () => BTNNextClick);
            // With right to left flow, adding Next, the label, Back and then Home shows them as
            // Home, Back, label, Next from left to right.
            _lblStep = new Label();
            _lblStep.Name = "lblStep";
            _lblStep.AutoSize = true;
            // With no anchor inside a flow panel, the label is centred in its row next to the
            // taller buttons.
            _lblStep.Anchor = AnchorStyles.None;
            _stepBar.Controls.Add(_lblStep);
            _btnBack = AddButton(_stepBar, "btnBack", "wizard.Back", () => BTNBackClick);
            _btnHome = AddButton(_stepBar, "btnHome", "wizard.Home", () => BTNHomeClick);

            this.Controls.Add(_innerBar);
            this.Controls.Add(_stepBar);
            this.Dock = DockStyle.Fill;
        }

        /// <summary>
        /// Shows "current of total"; current is one based.
        /// </summary>
        public void SetStepLabel(int current, int total)
        {
            // The table text is a format string whose {0} receives current and {1} total. For
            // example, SetStepLabel(2, 5) fills in 2 and 5. A caller holding a zero based page
            // index must pass index + 1.
            _lblStep.Text = string.Format(Localize.GetString("wizard.StepOfSteps"), current, total);
        }

        public void SetBtnHomeEnabled(bool enabled)
        {
            _btnHome.Enabled = enabled;
        }

        public void SetBtnBackEnabled(bool enabled)
        {
            _btnBack.Enabled = enabled;
        }

        public void SetBtnNextEnabled(bool enabled)
        {
            _btnNext.Enabled = enabled;
        }

        public void SetInnerButtonBarVisiblity(bool visible)
        {
            _innerBar.Visible = visible;
        }

        #region Inner toolbar buttons (null leaves the button as it is)

        public void SetInnerBackButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerBack, enabled);
        }

        public void SetInnerNextButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerNext, enabled);
        }

        public void SetInnerUpButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerMoveUp, enabled);
        }

        public void SetInnerDownButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerMoveDown, enabled);
        }

        public void SetInnerPasteButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerPaste, enabled);
        }

        public void SetInnerCutButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerCut, enabled);
        }

        public void SetInnerCopyButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerCopy, enabled);
        }

        #endregion

        public void DoDispose()
        {
            // The click lambdas hang on child buttons, which Dispose releases along with this
            // control, so nothing is unhooked first.
            this.Dispose();
        }

        #region Private Methods

        /// <summary>
        /// A button labelled from the text table whose click raises the event given by handler
        /// (read at click time, so subscribers added later are reached).
        /// </summary>
        private Button AddButton(Control bar, string name, string textKey, Func<EventHandler> handler)
        {
            Button button = new Button();
            button.Name = name;
            button.Text = Localize.GetString(textKey);
            button.AutoSize = true;
            button.Click += (sender, e) =>
            {
                EventHandler clicked = handler();
                if (clicked != null)
                {
                    // The sender passed on is the clicked button, not this WizardManager.
                    clicked(sender, e);
                }
            };
            bar.Controls.Add(button);
            return button;
        }

        private static void SetEnabled(Button button, bool? enabled)
        {
            if (enabled.HasValue)
            {
                button.Enabled = enabled.Value;
            }
        }

        #endregion
    }
}
