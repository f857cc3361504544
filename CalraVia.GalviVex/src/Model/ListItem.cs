namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// An entry of a list parameter: the value stored in the project and the text shown.
    /// </summary>
    internal class ListItem
    {
        /// <summary>
        /// An item whose text comes from its tag (see Localize).
        /// </summary>
        internal ListItem(string tag, string value, bool localizable, string img)
            : this(tag, tag, value, localizable, img)
        {
        }

        internal ListItem(string tag, string text, string value, bool localizable, string img)
        {
            Tag = tag;
            Text = text;
            Value = value;
            Localizable = localizable;
            Img = img;
        }

        internal string Tag { get; private set; }

        internal string Text { get; set; }

        internal string Value { get; private set; }

        internal bool Localizable { get; private set; }

        /// <summary>
        /// Id of the image of the item, empty for none.
        /// </summary>
        internal string Img { get; private set; }

        /// <summary>
        /// Sets the text from the tag: its translation when the item is localizable.
        /// </summary>
        internal void Localize()
        {
            Text = Localizable ? CalraVia.GalviVex.Localization.Localize.GetString(Tag) : Tag;
        }
    }
}
