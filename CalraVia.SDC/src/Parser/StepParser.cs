/*
 * Reads the mode and the step list from an SDC configuration document. It checks that the mode is
 * known and that the step count fits it, then builds each Step in document order. Every step is
 * handed the shared items section so it can resolve its item ids against it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Manager;

namespace CalraVia.SDC.Parser
{
    class StepParser
    {
        #region XML Tags
        private const string SDC_XML_STEPS = "steps";
        private const string SDC_XML_ROOT = "sdc";
        private const string SDC_XML_ITEMS = "items";
        private const string SDC_XML_STEPS_MODE = "mode"; //under tag "steps"
        private const string SDC_XML_STEP = "step";
        private const string SDC_XML_STEP_WIZARD = "wizard";
        private const string SDC_XML_STEP_TAB = "tab";
        private const string SDC_XML_STEP_SINGLESTEP = "single";
        #endregion


        /// <summary>
        /// Parse the SDC XML Config and Gets the style and Step list
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="style"></param>
        /// <param name="stepList"></param>
        internal static void ParseSteps(XmlDocument doc, out SDCStyle style, out List<Step> stepList)
        {

            //Styling
            XmlNode steps = doc.SelectSingleNode(string.Format("{0}/{1}", SDC_XML_ROOT, SDC_XML_STEPS));
            // The items section is shared by all steps; each step picks from it the control nodes
            // whose id matches one of its items.
            XmlNode items = doc.SelectSingleNode(string.Format("{0}/{1}", SDC_XML_ROOT, SDC_XML_ITEMS));

            if (steps.Attributes[SDC_XML_STEPS_MODE] == null)
                throw new BTException(string.Format(Localize.GetString("err.AttributeManadatory"), SDC_XML_STEPS_MODE, SDC_XML_STEPS));


            string sstyle = steps.Attributes[SDC_XML_STEPS_MODE].Value;
            // Mode is matched after lowercasing and trimming, so " Wizard " is accepted as wizard.
            switch (sstyle.ToLower().Trim())
            {
                case SDC_XML_STEP_WIZARD:
                    style = SDCStyle.Wizard;
                    break;
                case SDC_XML_STEP_SINGLESTEP:
                    style = SDCStyle.SingleStep;
                    break;
                case SDC_XML_STEP_TAB:
                    style = SDCStyle.Tab;
                    break;
                default:
                    throw new BTException(Localize.GetString("err.SDCModeNotValid"));
            }

            //Steps
            XmlNodeList stepNodes = steps.SelectNodes(SDC_XML_STEP);

            // Together these checks mean single mode needs exactly one step, and wizard or tab
            // mode needs at least two. One step in tab mode throws, as do three steps in single
            // mode.
            if (stepNodes == null || stepNodes.Count == 0)
                throw new BTException(Localize.GetString("err.StepsNodeMandatory"));

            if (stepNodes.Count == 1 && style != SDCStyle.SingleStep)
                throw new BTException(Localize.GetString("err.OnlyOneStepInWizardOrTab"));

            if (stepNodes.Count > 1 && style == SDCStyle.SingleStep)
                throw new BTException(Localize.GetString("err.SingleStepModeWithMultipleSteps"));
            stepList = new List<Step>();

            //Progressive Index to store the order of steps that will be rendered: from left to right, or from one step to the next one: from 0 to N

            int stepIndex = 0;
            // Indexes run 0, 1, 2 in document order; StepManager starts at index 0 and looks steps
            // up by this value.
            foreach (XmlNode node in steps.SelectNodes(SDC_XML_STEP))
            {
                stepList.Add(new Step(node, items, style, stepIndex++));
            }

        }
    }
}
