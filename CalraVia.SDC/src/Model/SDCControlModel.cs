/*
 * Describes one control placed in an SDC step: its type, grid column, id and owning step, plus a
 * type-specific configuration built from the control's XML node.
 */
using System;
using CalraVia.SDC.Utility;
using System.Xml;
using CalraVia.Core.SDCCore;
using CalraVia.SDC.Manager;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// Type of controls in SDC panel
    /// </summary>
    public class SDCControlModel
    {
        internal SDCControlType ControlType { get; set; }
        internal int Column { get; set; }        
        internal int Id { get; set; }
        internal int StepId { get; set; }
        internal SDCComponentConfiguration Configuration { get; set; }
        internal int ComponentId { get; set; }

        /// <summary>
        /// Step calls this with the matching node from the items section, after checking that its
        /// id equals the item id. So the id and the column come from different XML elements.
        /// </summary>
        internal SDCControlModel(XmlNode n, int id, int stepId, SDCControlType controltype, int column)
        {
            this.Id = id;
            this.Column = column;
            this.ControlType = controltype;
            this.StepId = stepId;

            // Each known type gets its own configuration class that reads node n. A type missing
            // from this switch, such as Unknown, leaves Configuration null. ComponentId is not set
            // here and stays 0 until assigned.
            switch (ControlType)
            {
                case SDCControlType.BTGUI:
                    Configuration = new BTGUIConfiguration(n);
                    break;
                case SDCControlType.GalviVex:
                    Configuration = new GalviVex.Factory.GalviVexConfiguration(n);
                    break;
                case SDCControlType.BTTree:
                    Configuration = new BTTree.Factory.BTTreeConfiguration(n);
                    break;
                case SDCControlType.BTCurveRendering:
                    Configuration = new CurveRenderingConfiguration(n);
                    break;
                case SDCControlType.MyTestComponent:
                    Configuration = new SDCComponentTest.MySDCComponentConfiguration(n);
                    break;
                case SDCControlType.AddressBook:
                    Configuration = new AddressBookConfiguration(n);
                    break;
                case SDCControlType.RingTones:
                    Configuration = new RingTonesConfiguration(n);
                    break;
            }

        }
    }

}
