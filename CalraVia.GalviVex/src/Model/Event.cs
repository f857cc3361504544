namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A rule of the event declarations: when the origin's value meets the condition, the event
    /// acts on the target.
    /// </summary>
    internal class Event
    {
        private static int _maxCycle = 10;

        /// <summary>
        /// Largest number of passes of a cascade of events (targets changed by an event run their
        /// own events in the next pass). Shared by every instance of the component.
        /// </summary>
        internal static int MaxCycle
        {
            get { return _maxCycle; }
            set { _maxCycle = value; }
        }

        internal string Id { get; set; }

        internal EventTypes Type { get; set; }

        internal int Priority { get; set; }

        /// <summary>
        /// Parameter id, or column key in a grid row, whose value the condition tests.
        /// </summary>
        internal string Origin { get; set; }

        /// <summary>
        /// When the event runs (flags, despite the name).
        /// </summary>
        internal EventStart OnlyOnInit { get; set; }

        /// <summary>
        /// A target changed by this event runs its own events.
        /// </summary>
        internal bool Recursive { get; set; }

        /// <summary>
        /// Parameter id, column key in the same grid row, or grid node id.
        /// </summary>
        internal string Target { get; set; }

        internal ConditionOperator CondOperator { get; set; }

        internal string ConditionValue { get; set; }

        internal string TargetValue { get; set; }

        /// <summary>
        /// The target value is a resource key.
        /// </summary>
        internal bool TargetLocalize { get; set; }

        /// <summary>
        /// Id of the grid entity whose rows the event is meant for; null for any.
        /// </summary>
        internal string EntityID { get; set; }
    }
}
