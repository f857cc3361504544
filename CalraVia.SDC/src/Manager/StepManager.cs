using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC.Model;
using System.Linq;
using CalraVia.SDC.Parser;
using CalraVia.SDC.Utility;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Class to manage SDC steps and corresponding components
    /// </summary>
    class StepManager
    {
        /// <summary>
        /// Event for collecting and logging error
        /// </summary>
        internal event ErrorCollectedEventHandler ErrorCollected;

        List<Step> _stepList;

        internal List<Step> StepList
        {
            get { return _stepList; }
            set { _stepList = value; }
        }
        private SDCStyle _style;

        internal SDCStyle Style
        {
            get { return _style; }
            set { _style = value; }
        }
        Step _currentStep;

        internal Step CurrentStep
        {
            get { return _currentStep; }
            set { _currentStep = value; }
        }
        /// <summary>
        /// Zero based index of current step: when SDC is in Wizard or Tab mode, this value is the index of 
        /// SelectedTab or CurrentWizardPage
        /// </summary>
        int _currentStepIndex;

      


        /// <summary>
        /// Constructor of StepManager
        /// </summary>
        /// <param name="sdcXmlConfFile"></param>
        internal StepManager(string sdcXmlConfFile)
        {
            // A missing file gets the same generic internal error as any parse failure.
            if (!File.Exists(sdcXmlConfFile))
                throw new BTException(Localize.GetString("err.internalError"));
     
            try
            {

                XmlDocument doc = new XmlDocument();
                doc.Load(sdcXmlConfFile);



                // Retrieving details from SDCConfFile
                StepParser.ParseSteps(doc, out _style, out _stepList);

                // The parser numbers steps from 0 in document order, so step 0 is always the first
                // step node.
                GoToStep(0);
            }
            catch (Exception ex)
            {
                // BTException messages from the parser pass through unchanged. Any other failure,
                // such as a missing required XML node or attribute, becomes the generic internal
                // error.
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(Localize.GetString("err.internalError"));
            }
        }


       


        /// <summary>
        /// Return the list of subscribers to a specific event type raised from a component
        /// </summary>
        /// <param name="publisherId"></param>
        /// <param name="eventType"></param>
        /// <returns></returns>
        internal List<int> GetSubscribers(int publisherId, SDCMangedEvents eventType)
        {
            // Only the current step's events are searched. Wiring declared in other steps is not
            // seen until GoToStep selects that step.
            return _currentStep.GetSubscribers(publisherId, eventType);
        }


        /// <summary>
        /// Returns step from step Index
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        internal Step GetStepFromIndex(int index)
        {

            // Matches on Index, not Id. Throws ArgumentOutOfRangeException when no step has this
            // index, and returns the first in list order if several match.
            var ret = (from step in _stepList
                       where step.Index == index
                       select step);

            var retList = ret.ToList<Step>();

            return retList[0];
        }

        /// <summary>
        /// Step manager will take user to a specific step
        /// </summary>
        /// <param name="index"></param>
        internal void GoToStep(int index)
        {
            // The index is stored before the lookup, so an index with no step throws while
            // _currentStepIndex already holds the new value.
            _currentStepIndex = index;
            SetCurrentStep();
        }




        /// <summary>
        /// Sets the CurrentStep
        /// </summary>
        private void SetCurrentStep()
        {
            _currentStep = GetStepFromIndex(_currentStepIndex);
        }

        /// <summary>
        /// Get a list of Controls associated with all Steps
        /// </summary>
        /// <returns></returns>
        internal List<SDCControlModel> GetAllControls()
        {
            List<SDCControlModel> retList = new List<SDCControlModel>();
            // Controls come in step order, then item order within each step, and the models are
            // the same instances the steps hold.
            StepList.ForEach(delegate(CalraVia.SDC.Model.Step step)
            {
                retList.AddRange(step.ControlList);
            }
            );
            return retList;
        }

        /// <summary>
        /// Free all resources used by this class
        /// </summary>
        internal void Dispose()
        {
            // After this StepList is null, so methods that walk it must not be called.
            if (_stepList != null)
            {
                _stepList.Clear();
                _stepList = null;
            }
            GC.Collect();
        }



        /// <summary>
        /// Gets the list of step ids from config xml
        /// </summary>
        /// <returns></returns>
        internal List<int> GetStepIdList()
        {
            List<int> rList = new List<int>();
            // Ids are returned in step order, which is the order of the step nodes in the file.
            _stepList.ForEach(delegate(CalraVia.SDC.Model.Step step)
            {
                rList.Add(step.Id);
            }
            );
            return rList;
        }


        /// <summary>
        /// Gets the Step Index from stepId
        /// </summary>
        /// <param name="stepId"></param>
        /// <returns></returns>
        internal int GetStepIndexFromStepId(int stepId)
        {
            // Returns -1 when no step has this id. With duplicate ids the last match wins.
            int stepIndex = -1;
            _stepList.ForEach(delegate(CalraVia.SDC.Model.Step step)
            {
                if (step.Id == stepId)
                {
                    stepIndex = step.Index;
                }
            });
            return stepIndex;
        }
    }
}
