using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Text;
using System.Xml;
using CalraVia.SDC.Utility;
using CalraVia.Core.Exceptions;
using CalraVia.Core.SDCCore;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Manager;

namespace CalraVia.SDC.Model
{

    /// <summary>
    /// A Step holds a list of contorl addes to the SDC layout grid. Also the Layout properties provide the meta info on SDC containing the step
    /// </summary>
    class Step
    {
        #region XML Tags
        private const string SDC_XML_LAYOUT = "layout";
        private const string SDC_XML_ITEM = "item";
        private const string SDC_XML_BTTREES = "bttrees";
        private const string SDC_XML_BTTREE = "bttree";
        private const string SDC_XML_BTGUIS = "btguis";
        private const string SDC_XML_BTGUI = "btgui";
        private const string SDC_XML_GALVIVEXS = "galvivexs";
        private const string SDC_XML_GALVIVEX = "galvivex";
        private const string SDC_XML_BTCURVERENDERINGS = "btcurverenderings";
        private const string SDC_XML_BTCURVERENDERING = "btcurverendering";
        private const string SDC_XML_MYTESTCOMPONENTS = "mytestcomponents";
        private const string SDC_XML_MYTESTCOMPONENT = "mytestcomponent";
        private const string SDC_XML_ADDRESSBOOKS = "addressbooks";
        private const string SDC_XML_ADDRESSBOOK = "addressbook";
        private const string SDC_XML_RINGTONES = "ringtones";
        private const string SDC_XML_RINGTONE = "ringtone";
        #endregion

        private SDCStyle _style;
        string _name;
        Layout _layout;
        int _id;
        int _index;
        Events _eventList;
        List<SDCControlModel> _controlList;
        /// <summary>
        /// Name of the step. To be used only in Tab mode
        /// </summary>
        internal string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// Layout properties of the step
        /// </summary>
        internal Layout Layout
        {
            get { return _layout; }
            set { _layout = value; }
        }

        /// <summary>
        /// Unique identifier of the step
        /// </summary>
        internal int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        /// <summary>
        /// Zero based index of the step
        /// </summary>
        internal int Index
        {
            get { return _index; }
            set { _index = value; }
        }

        /// <summary>
        /// Events created in Step
        /// </summary>
        internal Events EventList
        {
            get { return _eventList; }
            set { _eventList = value; }
        }

        /// <summary>
        /// List of all the Contols associated with a particular step
        /// </summary>
        internal List<SDCControlModel> ControlList
        {
            get { return _controlList; }
            set { _controlList = value; }
        }

        /// <summary>
        /// Hah table for all Controls and their respective Column position and Component ids
        /// </summary>
        private Hashtable _htControls = new Hashtable();

        
        /// <summary>
        /// Constructor for Step
        /// </summary>
        /// <param name="id"></param>
        /// <param name="controlList"></param>
        internal Step(int id, List<SDCControlModel> controlList)
        {
            // This overload sets only the id and the controls. EventList must be assigned before
            // GetSubscribers is called.
            _controlList = controlList;
            _id = id;
        }



        /// <summary>
        /// Constructor for Step 
        /// </summary>
        /// <param name="stepNode"></param>
        /// <param name="itemsNode"></param>
        /// <param name="style"></param>
        /// <param name="index"></param>
        internal Step(XmlNode stepNode,XmlNode itemsNode, SDCStyle style, int index)
        {
            // index is the zero-based position in document order given by the parser. id is read
            // from XML and need not follow it.
            _index = index;
            _style = style;
            _controlList = new List<SDCControlModel>();

            if (stepNode.Attributes["id"] == null)
                throw new BTException(Localize.GetString("IDMandatory"));
            if (!int.TryParse(stepNode.Attributes["id"].Value, out _id))
                throw new BTException(Localize.GetString("IDMandatory"));


            // The name is read only in Tab mode, so in other modes it stays null even if the
            // attribute exists.
            if (_style == SDCStyle.Tab) // Step Name is mandatory in Tab mode
            {
                if (stepNode.Attributes["name"] == null)
                    throw new BTException(Localize.GetString("err.NameMandatoryInTabs"));
                _name = stepNode.Attributes["name"].Value;
            }

            // A missing layout element passes null to Layout.
            XmlNode layout = stepNode.SelectSingleNode(SDC_XML_LAYOUT);
            _layout = new Layout(layout);



            foreach (XmlNode item in stepNode.SelectNodes(SDC_XML_ITEM))
            {
                if (item.Attributes["id"] == null)
                    throw new BTException(Localize.GetString("IDMandatory"));
                if (item.Attributes["type"] == null)
                    throw new BTException(Localize.GetString("TypeMandatory"));

                string stype = item.Attributes["type"].Value;
                int itemid, column, width;
                if (!int.TryParse(item.Attributes["id"].Value, out itemid))
                    throw new BTException(Localize.GetString("IDNotCorrect"));
                // Column defaults to 0 when absent, and a present but non-numeric value throws.
                // Negative or large numbers are not rejected here.
                column = -1; // -1 is not a valid column and if in tag is not defined is set to 0 (left column)
                if (item.Attributes["column"] == null)
                    column = 0;
                else
                    if (!int.TryParse(item.Attributes["column"].Value, out column))
                        throw new BTException(Localize.GetString("ColumnNotCorrect"));

                // Width follows the same rule, with a default of 100.
                width = -1;// -1 is not a valid column and if in tag is not defined is set to 100
                if (item.Attributes["width"] == null)
                    width = 100;
                else
                    if (!int.TryParse(item.Attributes["width"].Value, out width))
                        throw new BTException(Localize.GetString("WidthNotCorrect"));



                SDCControlType controltype = SDCControlType.Unknown;
                string txpath = string.Empty;
                // Types are lower-cased before matching, so "BTTree" and "bttree" both work.
                switch (stype.ToLower())
                {
                    case SDC_XML_BTTREE:
                        controltype = SDCControlType.BTTree;
                        // The path is relative to the items section, so an item of type bttree is
                        // looked up under items/bttrees/bttree.
                        txpath = string.Format("{0}/{1}", SDC_XML_BTTREES, SDC_XML_BTTREE);
                        break;
                    case SDC_XML_BTGUI:
                        controltype = SDCControlType.BTGUI;
                        txpath = string.Format("{0}/{1}", SDC_XML_BTGUIS, SDC_XML_BTGUI);
                        break;
                    case SDC_XML_GALVIVEX:
                        controltype = SDCControlType.GalviVex;
                        txpath = string.Format("{0}/{1}", SDC_XML_GALVIVEXS, SDC_XML_GALVIVEX);
                        break;
                    case SDC_XML_BTCURVERENDERING:
                        controltype = SDCControlType.BTCurveRendering;
                        txpath = string.Format("{0}/{1}", SDC_XML_BTCURVERENDERINGS, SDC_XML_BTCURVERENDERING);
                        break;
                    case SDC_XML_MYTESTCOMPONENT:
                        controltype = SDCControlType.MyTestComponent;
                        txpath = string.Format("{0}/{1}", SDC_XML_MYTESTCOMPONENTS, SDC_XML_MYTESTCOMPONENT);
                        break;
                    case SDC_XML_ADDRESSBOOK:
                        controltype = SDCControlType.AddressBook;
                        txpath = string.Format("{0}/{1}", SDC_XML_ADDRESSBOOKS, SDC_XML_ADDRESSBOOK);
                        break;
                    case SDC_XML_RINGTONE:
                        controltype = SDCControlType.RingTones;
                        txpath = string.Format("{0}/{1}", SDC_XML_RINGTONES, SDC_XML_RINGTONE);
                        break;
                    default:
                        break;
                }
                // An unrecognised type aborts the whole parse rather than skipping the item.
                if (controltype == SDCControlType.Unknown)
                    throw new BTException(Localize.GetString("TypeNotCorrect"));
                else
                {

                    // Every element of this type in the items section is scanned, so each must
                    // carry a numeric id even if it belongs to another step. An item whose id
                    // matches nothing adds no control and raises no error.
                    foreach (XmlNode ctrl in itemsNode.SelectNodes(txpath))
                    {
                        if (ctrl.Attributes["id"] == null)
                            throw new BTException(Localize.GetString("err.IDMandatory"));

                        int ctrlId;
                        if (!int.TryParse(ctrl.Attributes["id"].Value, out ctrlId))
                            throw new BTException(Localize.GetString("err.IDNotCorrect"));

                        // Ids are matched only within the item's type, so elements of different
                        // types may share an id.
                        if (ctrlId.Equals(itemid))
                        {
                            SDCControlModel model = new SDCControlModel(ctrl, ctrlId, this.Id, controltype, column);
                            _htControls[model.Column] = model;
                            _controlList.Add(model);
                        }
                    }




                }

            }

            // Events node
            XmlNode events = stepNode.SelectSingleNode("events");

            // Events are parsed after the controls. Publisher and subscriber ids are not checked
            // against the items here.
            ParseEvents(events);



        }


        /// <summary>
        /// Parse the events defined in SDC Config XML
        /// </summary>
        /// <param name="node"></param>
        private void ParseEvents(XmlNode node)
        {
            _eventList = new Events(node);
        }

        /// <summary>
        /// Returns the first SDC Component configured in a particular Column in Step XML
        /// </summary>
        /// <param name="columnId"></param>
        /// <returns></returns>
        internal int GetSDCComponentIdFromColumnId(int columnId)
        {
            // Returns the component of the first control in item order for this column, or -1 when
            // the column is empty.
            foreach (SDCControlModel csm in _controlList)
            {
                if (csm.Column == columnId)
                    return csm.ComponentId;
            }

            return -1;
        }

        /// <summary>
        /// Return the list of subscribers to a specific event type raised from a component
        /// </summary>
        /// <param name="publisherId"></param>
        /// <param name="eventType"></param>
        /// <returns></returns>
        internal List<int> GetSubscribers(int publisherId, SDCMangedEvents eventType)
        {
            return _eventList.GetSubscribers(publisherId,eventType);
        }

       
    }
}
