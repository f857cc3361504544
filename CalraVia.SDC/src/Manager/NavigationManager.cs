/*
 * Drives step navigation for a list of steps in one of two styles: a tab strip (TabManager) or a
 * wizard with Home, Back and Next buttons (WizardManager). Whichever one was built is exposed
 * through NavigationControl. Every step change the user starts goes through IndexChanging, which
 * raises PageChanging so a subscriber can veto it unless AllowNavigate forces it through. In
 * wizard style the current step is held in _actualStep, and SetActualStep keeps the label and
 * buttons in line with it. In tab style the last accepted page is held in _selectedPageIndex, and
 * a rejected selection is reverted.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.SDC.Model;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Gui.Navigation;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC.Manager
{
    internal class NavigationManager
    {
        /// <summary>
        /// Raised with the target index before a step change; returning false vetoes it unless
        /// AllowNavigate is set. As with any multicast delegate, only the last subscriber's return
        /// value counts.
        /// </summary>
        internal event PageChangingEventHandler PageChanging;

        /// <summary>
        /// These seven events are relayed from the wizard's inner button bar by the
        /// _wizard_BTNInner handlers; in tab style nothing raises them.
        /// </summary>
        internal event EventHandler BTNInnerBackClick;
        internal event EventHandler BTNInnerNextClick;
        internal event EventHandler BTNInnerMoveUpClick;
        internal event EventHandler BTNInnerMoveDownClick;
        internal event EventHandler BTNInnerCutClick;
        internal event EventHandler BTNInnerPasteClick;
        internal event EventHandler BTNInnerCopyClick;

        /// <summary>
        /// When true, IndexChanging accepts a change even if PageChanging returns false; the
        /// handler is still called first.
        /// </summary>
        internal bool AllowNavigate { get; set; }

        /// <summary>
        /// Returns the tab or wizard manager that the constructor built for _style, which
        /// SDCControlManager then places in its layout. The null return is reached only for a style
        /// the constructor already rejects.
        /// </summary>
        internal UserControl NavigationControl
        {
            get
            {
                switch (_style)
                {
                    case SDCStyle.Tab:
                        return _tab;
                    case SDCStyle.Wizard:
                        return _wizard;
                }

                return null;
            }
        }

        /// <summary>
        /// Index of the first step; Home jumps here, and Home and Back are disabled while on it.
        /// </summary>
        private const int _firstStep = 0;


        private WizardManager _wizard = null;
        private TabManager _tab = null;

        private SDCStyle _style;
        private List<Step> _stepList;

        /// <summary>
        /// Number of steps, set only in wizard style; the last valid index is _stepNumber - 1.
        /// </summary>
        private int _stepNumber;
        /// <summary>
        /// Current wizard step; stays -1 until the constructor calls SetActualStep(_firstStep).
        /// </summary>
        private int _actualStep = -1;


        /// <summary>
        /// Last tab index that passed IndexChanging, used to restore the selection when a change is
        /// vetoed.
        /// </summary>
        private int _selectedPageIndex;
        /// <summary>
        /// Set while a vetoed tab selection is being reverted, so the handler ignores the change it
        /// causes itself.
        /// </summary>
        private bool _silent;


        /// <summary>
        /// Throws for any other style, and in wizard style for fewer than two steps. Event handlers
        /// are attached last, so the initial selection is made without raising PageChanging.
        /// </summary>
        internal NavigationManager(SDCStyle style, List<Step> stepList)
        {
            if (style != SDCStyle.Wizard && style != SDCStyle.Tab)
            {
                throw new BTException(Localize.GetString("err.internalError"));
            }

            _style = style;
            _stepList = stepList;

            switch (_style)
            {
                case SDCStyle.Tab:

                    _tab = new TabManager();
                    // Adds one page per step in index order, titled with the localized step name.
                    for (int i = 0; i < stepList.Count; i++)
                    {
                        var step = SDCUtility.GetStepFromIndex(i, stepList);
                        _tab.AddPage(Localize.GetString(step.Name));
                    }

                    _tab.SelectedPageIndex = _selectedPageIndex;

                    break;

                case SDCStyle.Wizard:

                    _wizard = new WizardManager();
                    _stepNumber = stepList.Count;
                    if (_stepNumber < 2)
                    {
                        throw new BTException(string.Format(Localize.GetString("err.NumeberOfStepsNotCorrect"),
                                                            _stepNumber.ToString()));
                    }

                    SetActualStep(_firstStep);

                    break;
            }


            AssignEventHandlers();

        }

        private void AssignEventHandlers()
        {
            if (_wizard != null)
            {
                _wizard.BTNBackClick += _wizard_BTNBackClick;
                _wizard.BTNHomeClick += _wizard_BTNHomeClick;
                _wizard.BTNNextClick += _wizard_BTNNextClick;

                _wizard.BTNInnerBackClick += _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick += _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick += _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick += _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick += _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick += _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick += _wizard_BTNInnerCopyClick;
            }

            if (_tab != null)
            {
                _tab.SelectedIndexChanged += _tab_SelectedIndexChanged;
            }
        }

        /// <summary>
        /// A vetoed change is undone by assigning the previous index back while _silent is on, so
        /// the reverting assignment is not checked again.
        /// </summary>
        private void _tab_SelectedIndexChanged(object sender, GUI.CommonComponents.Grids.Misc.PageManagerEventArgs e)
        {
            if (_silent)
            {
                return;
            }

            if (!IndexChanging(e.SelectedId))
            {
                _silent = true;
                _tab.SelectedPageIndex = _selectedPageIndex;
                _silent = false;
                return;
            }

            _selectedPageIndex = _tab.SelectedPageIndex;
        }

        /// <summary>
        /// The label is one-based. With three steps, index 0 shows 1 of 3 with Home and Back
        /// disabled, and index 2 shows 3 of 3 with Next disabled.
        /// </summary>
        private void SetActualStep(int actStep)
        {
            _actualStep = actStep;
            _wizard.SetStepLabel(_actualStep + 1, _stepNumber);
            _wizard.SetBtnHomeEnabled(_actualStep > _firstStep);
            _wizard.SetBtnBackEnabled(_actualStep > _firstStep);
            _wizard.SetBtnNextEnabled(_actualStep < _stepNumber - 1);
        }

        /// <summary>
        /// No range check is made here; SetActualStep disables Next on the last step.
        /// </summary>
        private void _wizard_BTNNextClick(object sender, EventArgs e)
        {
            var newIndex = _actualStep + 1;
            if (IndexChanging(newIndex))
            {
                SetActualStep(newIndex);
            }
        }

        private void _wizard_BTNHomeClick(object sender, EventArgs e)
        {
            var newIndex = _firstStep;
            if (IndexChanging(newIndex))
            {
                SetActualStep(newIndex);
            }
        }

        private void _wizard_BTNBackClick(object sender, EventArgs e)
        {
            // Mirrors Next; SetActualStep disables Back at index 0.
            var newIndex = _actualStep - 1;
            if (IndexChanging(newIndex))
            {
                SetActualStep(newIndex);
            }
        }

        /// <summary>
        /// Each inner-button handler passes the click, with the original sender and arguments, to
        /// this class's event of the same name, and does nothing when there is no subscriber.
        /// </summary>
        private void _wizard_BTNInnerPasteClick(object sender, EventArgs e)
        {
            if (BTNInnerPasteClick != null)
            {
                BTNInnerPasteClick(sender, e);
            }
        }

        private void _wizard_BTNInnerNextClick(object sender, EventArgs e)
        {
            if (BTNInnerNextClick != null)
            {
                BTNInnerNextClick(sender, e);
            }
        }

        private void _wizard_BTNInnerMoveUpClick(object sender, EventArgs e)
        {
            if (BTNInnerMoveUpClick != null)
            {
                BTNInnerMoveUpClick(sender, e);
            }
        }

        private void _wizard_BTNInnerMoveDownClick(object sender, EventArgs e)
        {
            if (BTNInnerMoveDownClick != null)
            {
                BTNInnerMoveDownClick(sender, e);
            }
        }

        private void _wizard_BTNInnerCopyClick(object sender, EventArgs e)
        {

            if (BTNInnerCopyClick != null)
            {
                BTNInnerCopyClick(sender, e);
            }
        }


        private void _wizard_BTNInnerCutClick(object sender, EventArgs e)
        {
            if (BTNInnerCutClick != null)
            {
                BTNInnerCutClick(sender, e);
            }
        }

        private void _wizard_BTNInnerBackClick(object sender, EventArgs e)
        {
            if (BTNInnerBackClick != null)
            {
                BTNInnerBackClick(sender, e);
            }
        }



        /// <summary>
        /// Detaches exactly the handlers that AssignEventHandlers attached.
        /// </summary>
        private void UnassignEventHandlers()
        {
            if (_wizard != null)
            {
                _wizard.BTNBackClick -= _wizard_BTNBackClick;
                _wizard.BTNHomeClick -= _wizard_BTNHomeClick;
                _wizard.BTNNextClick -= _wizard_BTNNextClick;

                _wizard.BTNInnerBackClick -= _wizard_BTNInnerBackClick;
                _wizard.BTNInnerCutClick -= _wizard_BTNInnerCutClick;
                _wizard.BTNInnerMoveDownClick -= _wizard_BTNInnerMoveDownClick;
                _wizard.BTNInnerMoveUpClick -= _wizard_BTNInnerMoveUpClick;
                _wizard.BTNInnerNextClick -= _wizard_BTNInnerNextClick;
                _wizard.BTNInnerPasteClick -= _wizard_BTNInnerPasteClick;
                _wizard.BTNInnerCopyClick -= _wizard_BTNInnerCopyClick;
            }

            if (_tab != null)
            {
                _tab.SelectedIndexChanged -= _tab_SelectedIndexChanged;
            }
        }

        /// <summary>
        /// In wizard style the move can be vetoed, and an unapproved index leaves the step
        /// unchanged. In tab style the index is assigned directly, and any veto is applied by
        /// _tab_SelectedIndexChanged when the tab reports the change.
        /// </summary>
        internal void GoToStep(int stepIndex)
        {
            if (_wizard != null)
            {
                if (IndexChanging(stepIndex))
                {
                    SetActualStep(stepIndex);
                }
            }

            if (_tab != null)
            {
                _tab.SelectedPageIndex = stepIndex;
            }
        }

        internal void SetBTGUIButtonsVisibility(bool visible)
        {
            if (_wizard == null)
            {
                return;
            }

            _wizard.SetInnerButtonBarVisiblity(visible);
        }

        /// <summary>
        /// Does nothing in tab style. The nullable flags go straight to the wizard's inner buttons,
        /// in the parameter order back, ahead, up, down, copy, cut, paste.
        /// </summary>
        internal void SetBTGUIButtonsEnabled(bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled)
        {
            if (_wizard == null)
            {
                return;
            }

            _wizard.SetInnerBackButtonEnabled(backEnabled);
            _wizard.SetInnerNextButtonEnabled(aheadEnabled);
            _wizard.SetInnerUpButtonEnabled(upEnabled);
            _wizard.SetInnerDownButtonEnabled(downEnabled);
            _wizard.SetInnerPasteButtonEnabled(pasteEnabled);
            _wizard.SetInnerCutButtonEnabled(cutEnabled);
            _wizard.SetInnerCopyButtonEnabled(copyEnabled);

        }

        /// <summary>
        /// The wizard is only released with DoDispose, while the tab also gets Dispose. Both
        /// references are cleared, so a second call does nothing.
        /// </summary>
        internal void Dispose()
        {
            if (_wizard != null)
            {
                _wizard.DoDispose();
                _wizard = null;
            }

            if (_tab != null)
            {
                _tab.DoDispose();
                _tab.Dispose();
                _tab = null;
            }
        }

        /// <summary>
        /// Evaluates left to right: with no subscriber the change is allowed without checking
        /// AllowNavigate. Otherwise PageChanging is always called, and a false answer is overridden
        /// when AllowNavigate is true.
        /// </summary>
        protected bool IndexChanging(int nextPage)
        {
            return PageChanging == null || PageChanging(nextPage) || AllowNavigate;
        }
    }
}
