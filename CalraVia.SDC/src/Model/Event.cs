/*
 * Builds one event routing rule from an XML event node: which component publishes it, which event
 * type it is and which component ids receive it. Attributes are read and checked in turn, and any
 * non-numeric id stops the parse with a BTException.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using CalraVia.SDC.Utility;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Model
{
    class Event
    {
        private const string SDC_XML_EVENT_SUBSCRIBERID = "subscriberId";
        private const string SDC_XML_EVENT_EVENTTYPE = "eventType";
        private const string SDC_XML_EVENT_PUBLISHERID = "publisherId";

        int _eventId;

        public int EventId
        {
            get { return _eventId; }
            set { _eventId = value; }
        }
        int _publisherId;

        public int PublisherId
        {
            get { return _publisherId; }
            set { _publisherId = value; }
        }
        SDCMangedEvents _eventType;

        public SDCMangedEvents EventType
        {
            get { return _eventType; }
            set { _eventType = value; }
        }
        List<int> _subscriberIdList;

        public List<int> SubscriberIdList
        {
            get { return _subscriberIdList; }
            set { _subscriberIdList = value; }
        }

        public Event(XmlNode eventNode)
        {
            // Subscribers are a colon-separated list, so "4:7:9" gives [4, 7, 9]. An empty piece,
            // as in "4::7", fails the number check and throws. Duplicates are kept here and are
            // removed only when Events gathers subscribers.
            string subscribers = eventNode.Attributes[SDC_XML_EVENT_SUBSCRIBERID].Value;
            string[] subs = subscribers.Split(':');
            _subscriberIdList = new List<int>();
            int id;
            foreach (string sub in subs)
            {
                if (!int.TryParse(sub, out id))
                    throw new BTException(string.Format(Localize.GetString("err.ValueMustBeNumeric"), SDC_XML_EVENT_SUBSCRIBERID));
                _subscriberIdList.Add(id);
            }
            string eventType = eventNode.Attributes[SDC_XML_EVENT_EVENTTYPE].Value;
            if (!int.TryParse(eventNode.Attributes["id"].Value, out _eventId))
                throw new BTException(string.Format(Localize.GetString("err.ValueMustBeNumeric"), "id"));

            if (!int.TryParse(eventNode.Attributes[SDC_XML_EVENT_PUBLISHERID].Value, out _publisherId))
                throw new BTException(string.Format(Localize.GetString("err.ValueMustBeNumeric"), SDC_XML_EVENT_PUBLISHERID));
            // Matching is exact and case-sensitive, and "DynamicNodeCountChanged" maps to the
            // BTParameterManager member. Any other text leaves the event type at the enum's
            // default value without an error.
            switch (eventType)
            {
                case "BTTree_NodeSelected":
                    _eventType = SDCMangedEvents.BTTree_NodeSelected;
                    break;
                case "GalviVex_PropertyModified":
                    _eventType = SDCMangedEvents.GalviVex_PropertyModified;
                    break;
                case "DynamicNodeCountChanged":
                    _eventType = SDCMangedEvents.BTParameterManager_DynamicNodeCountChanged;
                    break;
                default:
                    break;
            }
        }
    }
}
