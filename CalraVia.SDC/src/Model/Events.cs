/*
 * Keeps the events declared for one step and answers, for a publisher and an event type, which
 * components must be notified.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC.Model
{
    class Events
    {
        List<Event> _eventList;

        internal List<Event> EventList
        {
            get { return _eventList; }
            set { _eventList = value; }
        }


        public Events()
        {
            _eventList = new List<Event>();
        }
        public Events(XmlNode node)
        {
            _eventList = new List<Event>();
            // A step without an events node gets an empty list, so lookups return nothing rather
            // than failing. Only direct event children are read.
            if (node != null)
            {
                XmlNodeList eventNodes = node.SelectNodes("event");
                foreach (XmlNode n in eventNodes)
                {
                    _eventList.Add(new Event(n));
                }
            }
        }

        /// <summary>
        /// Return the list of subscribers to a specific event type raised from a component
        /// </summary>
        /// <param name="publisherId"></param>
        /// <param name="eventType"></param>
        /// <returns></returns>
        public List<int> GetSubscribers(int publisherId, SDCMangedEvents eventType)
        {
            // Merges subscribers from every matching rule, dropping repeats and keeping first-seen
            // order. For example, rules for publisher 1 with [2, 3] and [3, 4] give [2, 3, 4]. No
            // match gives an empty list, never null.
            List<int> retVal = new List<int>();
            foreach (Event evt in _eventList)
            {
                if (evt.PublisherId == publisherId && evt.EventType == eventType)
                {
                    foreach (int s in evt.SubscriberIdList)
                    {
                        if (!retVal.Contains(s))
                            retVal.Add(s);
                    }
                }
            }
            return retVal;
        }
    }


    
}
