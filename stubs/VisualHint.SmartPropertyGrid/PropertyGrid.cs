// Stand-in for VisualHint Smart PropertyGrid.Net, the commercial WinForms property grid, which no
// package registry serves. Written from its callers in the parameter grid component (CalraVia.GalviVex):
// a plain grid of category rows and property rows; each property is bound to a member of an
// object, read and written through the member's TypeConverter; the user types the value, picks it
// from a list, or presses the property's button.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace VisualHint.SmartPropertyGrid
{
    /// <summary>
    /// How the user edits a property.
    /// </summary>
    public enum PropertyFeel
    {
        /// <summary>A text box; the value is taken when the user leaves it or presses Enter.</summary>
        Text,
        /// <summary>A drop-down list of the values DisplayedValuesNeeded gives.</summary>
        List,
        /// <summary>The value as read-only text and a button that raises PropertyButtonClicked.</summary>
        Button
    }

    /// <summary>
    /// A grid of categories and properties, one row each, in the order they were appended.
    /// </summary>
    public class PropertyGrid : UserControl
    {
        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        public delegate void PropertyButtonClickedEventHandler(object sender, PropertyButtonClickedEventArgs e);

        public delegate void DisplayedValuesNeededEventHandler(object sender, DisplayedValuesNeededEventArgs e);

        /// <summary>
        /// The user changed the value of a property (not raised by PropertyValue.SetValue).
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        public event PropertyButtonClickedEventHandler PropertyButtonClicked;

        /// <summary>
        /// A list property needs the texts it offers; the handler sets DisplayedValues.
        /// </summary>
        public event DisplayedValuesNeededEventHandler DisplayedValuesNeeded;

        private const int ROW_HEIGHT = 24;
        private const int LABEL_WIDTH = 180;
        private const int INDENT = 12;

        private readonly FlowLayoutPanel _rows;
        private readonly Label _comment;
        private readonly List<PropertyEnumerator> _items = new List<PropertyEnumerator>();
        private PropertyEnumerator _selected;

        public PropertyGrid()
        {
            _rows = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoScroll = true };
            _comment = new Label { Dock = DockStyle.Bottom, Height = 48, Visible = false, BorderStyle = BorderStyle.FixedSingle };
            _rows.ClientSizeChanged += (sender, e) => _items.ForEach(item => item.Property.Row.Width = RowWidth());
            Controls.Add(_rows);
            Controls.Add(_comment);
        }

        /// <summary>
        /// Shows the comment of the selected property under the rows.
        /// </summary>
        public bool CommentsVisible
        {
            get { return _comment.Visible; }
            set { _comment.Visible = value; }
        }

        /// <summary>
        /// The property last focused, selected or edited; null when none.
        /// </summary>
        public PropertyEnumerator SelectedProperty
        {
            get { return _selected; }
        }

        /// <summary>
        /// Adds a category row under a category, or at the root when parent is null.
        /// </summary>
        public PropertyEnumerator AppendCategory(PropertyEnumerator parent, int id, string text, string comment)
        {
            return Append(new Property(this, id, Depth(parent), text, comment, null, null, PropertyFeel.Text), parent);
        }

        /// <summary>
        /// Adds a property row under a category, bound to the member memberName of container.
        /// </summary>
        public PropertyEnumerator AppendProperty(PropertyEnumerator category, int id, string text, object container, string memberName, PropertyFeel feel, string comment)
        {
            return Append(new Property(this, id, Depth(category), text, comment, container, memberName, feel), category);
        }

        /// <summary>
        /// The row of that id, null when there is none.
        /// </summary>
        public PropertyEnumerator FindProperty(int id)
        {
            return _items.Find(item => item.Property.Id == id);
        }

        /// <summary>
        /// Removes every row.
        /// </summary>
        public void Clear()
        {
            _selected = null;
            _comment.Text = string.Empty;
            _items.Clear();
            while (_rows.Controls.Count > 0)
                _rows.Controls[0].Dispose();
        }

        /// <summary>
        /// Selects the property, brings its row into view and puts the focus on its editor.
        /// </summary>
        public void SelectProperty(PropertyEnumerator propEnum)
        {
            Select(propEnum);
            EnsureVisible(propEnum);
            if (propEnum.Property.Editor.CanFocus)
                propEnum.Property.Editor.Focus();
        }

        /// <summary>
        /// Scrolls the rows, if needed, so that the row of the property is in view.
        /// </summary>
        public void EnsureVisible(PropertyEnumerator propEnum)
        {
            _rows.ScrollControlIntoView(propEnum.Property.Row);
        }

        /// <summary>
        /// Reads every value again from the objects the properties are bound to.
        /// </summary>
        public void RefreshValues()
        {
            _items.ForEach(item => item.Property.ShowValue());
        }

        /// <summary>
        /// Ends the user's edit of a property with the text given: the value is converted and
        /// written to the bound member, then PropertyChanged is raised and the values are read
        /// again. The editors call this; the text is what the user sees (a list item's text).
        /// </summary>
        public void CommitEdit(PropertyEnumerator propEnum, string text)
        {
            if (propEnum.Property.Value == null || !propEnum.Property.Enabled)
                return;
            Select(propEnum);
            propEnum.Property.Value.SetValue(text);
            OnPropertyChanged(new PropertyChangedEventArgs(propEnum));
            RefreshValues();
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, e);
        }

        protected virtual void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
        {
            if (PropertyButtonClicked != null)
                PropertyButtonClicked(this, e);
        }

        protected virtual void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
            if (DisplayedValuesNeeded != null)
                DisplayedValuesNeeded(this, e);
        }

        internal void ButtonClicked(PropertyEnumerator propEnum)
        {
            Select(propEnum);
            OnPropertyButtonClicked(new PropertyButtonClickedEventArgs(propEnum));
            RefreshValues();
        }

        internal string[] GetDisplayedValues(PropertyEnumerator propEnum)
        {
            DisplayedValuesNeededEventArgs e = new DisplayedValuesNeededEventArgs(propEnum);
            OnDisplayedValuesNeeded(e);
            return e.DisplayedValues ?? new string[0];
        }

        internal void Select(PropertyEnumerator propEnum)
        {
            _selected = propEnum;
            _comment.Text = propEnum.Property.Comment;
        }

        internal void CommentChanged(Property property)
        {
            if (_selected != null && _selected.Property == property)
                _comment.Text = property.Comment;
        }

        /// <summary>
        /// A row shows when its property and each category above it are visible.
        /// </summary>
        internal void ShowRows()
        {
            _items.ForEach(item => item.Property.Row.Visible = item.Property.Shown);
        }

        private PropertyEnumerator Append(Property property, PropertyEnumerator parent)
        {
            PropertyEnumerator propEnum = new PropertyEnumerator(property);
            property.Parent = parent == null ? null : parent.Property;
            property.Enumerator = propEnum;
            property.Row.Width = RowWidth();
            _items.Add(propEnum);
            _rows.Controls.Add(property.Row);
            property.ShowValue();
            return propEnum;
        }

        private int RowWidth()
        {
            return Math.Max(LABEL_WIDTH * 2, _rows.ClientSize.Width - SystemInformation.VerticalScrollBarWidth);
        }

        private static int Depth(PropertyEnumerator parent)
        {
            return parent == null ? 0 : parent.Property.Depth + 1;
        }

        internal static int RowHeight
        {
            get { return ROW_HEIGHT; }
        }

        internal static int LabelWidth(int depth)
        {
            return LABEL_WIDTH - INDENT * depth;
        }

        internal static int Indent(int depth)
        {
            return INDENT * depth;
        }
    }

    /// <summary>
    /// Points at a row of the grid.
    /// </summary>
    public class PropertyEnumerator
    {
        internal PropertyEnumerator(Property property)
        {
            Property = property;
        }

        public Property Property { get; private set; }
    }

    /// <summary>
    /// A row: a category (no value) or a property bound to a member of an object.
    /// </summary>
    public class Property
    {
        private readonly PropertyGrid _grid;
        private readonly PropertyFeel _feel;
        private readonly Label _label;
        private readonly PictureBox _picture;
        private readonly TextBox _text;
        private readonly ComboBox _list;
        private string _comment;
        private bool _visible = true;
        private bool _enabled = true;
        private bool _showing;

        internal Property(PropertyGrid grid, int id, int depth, string text, string comment, object container, string memberName, PropertyFeel feel)
        {
            _grid = grid;
            _feel = feel;
            _comment = comment;
            Id = id;
            Depth = depth;
            Row = new Panel { Height = PropertyGrid.RowHeight, Margin = new Padding(0), Padding = new Padding(PropertyGrid.Indent(depth), 0, 0, 0) };
            _label = new Label { Text = text, Dock = DockStyle.Left, Width = PropertyGrid.LabelWidth(depth), TextAlign = ContentAlignment.MiddleLeft, AutoEllipsis = true };
            _picture = new PictureBox { Dock = DockStyle.Left, Width = 18, SizeMode = PictureBoxSizeMode.CenterImage, Visible = false };
            if (container == null)
            {
                _label.Dock = DockStyle.Fill;
                _label.Font = new Font(_label.Font, FontStyle.Bold);
                Editor = _label;
            }
            else
            {
                Value = new PropertyValue(this, container, TypeDescriptor.GetProperties(container)[memberName]);
                Editor = CreateEditor(out _text, out _list);
                Editor.Dock = DockStyle.Fill;
                Row.Controls.Add(Editor);
            }
            Row.Controls.Add(_label);
            Row.Controls.Add(_picture);
        }

        public int Id { get; private set; }

        /// <summary>
        /// The label of the row.
        /// </summary>
        public string Text
        {
            get { return _label.Text; }
            set { _label.Text = value; }
        }

        /// <summary>
        /// Shown under the rows while the property is selected and CommentsVisible is set.
        /// </summary>
        public string Comment
        {
            get { return _comment; }
            set
            {
                _comment = value;
                _grid.CommentChanged(this);
            }
        }

        /// <summary>
        /// The bound value; null for a category.
        /// </summary>
        public PropertyValue Value { get; private set; }

        public bool Visible
        {
            get { return _visible; }
            set
            {
                _visible = value;
                _grid.ShowRows();
            }
        }

        /// <summary>
        /// The category the property is under, null at the root.
        /// </summary>
        internal Property Parent { get; set; }

        internal bool Shown
        {
            get { return _visible && (Parent == null || Parent.Shown); }
        }

        /// <summary>
        /// A disabled property is shown greyed and cannot be edited.
        /// </summary>
        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                if (Value != null)
                    Editor.Enabled = value;
            }
        }

        /// <summary>
        /// Draws the label in bold.
        /// </summary>
        public bool Bold
        {
            get { return _label.Font.Bold; }
            set { _label.Font = new Font(_label.Font, value ? FontStyle.Bold : FontStyle.Regular); }
        }

        /// <summary>
        /// Shown before the label; null for none.
        /// </summary>
        public Image Image
        {
            get { return _picture.Image; }
            set
            {
                _picture.Image = value;
                _picture.Visible = value != null;
            }
        }

        internal int Depth { get; private set; }

        internal Panel Row { get; private set; }

        internal Control Editor { get; private set; }

        internal PropertyEnumerator Enumerator { get; set; }

        /// <summary>
        /// Puts the value of the bound member in the editor.
        /// </summary>
        internal void ShowValue()
        {
            if (Value == null)
                return;

            _showing = true;
            string display = Value.DisplayString;
            if (_feel == PropertyFeel.List)
            {
                _list.Items.Clear();
                _list.Items.AddRange(_grid.GetDisplayedValues(Enumerator));
                _list.SelectedIndex = _list.Items.IndexOf(display);
            }
            else
            {
                _text.Text = display;
            }
            _showing = false;
        }

        private Control CreateEditor(out TextBox text, out ComboBox list)
        {
            text = null;
            list = null;
            if (_feel == PropertyFeel.List)
            {
                ComboBox combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
                combo.Enter += (sender, e) => _grid.Select(Enumerator);
                combo.SelectedIndexChanged += (sender, e) =>
                {
                    if (!_showing && combo.SelectedIndex >= 0)
                        _grid.CommitEdit(Enumerator, combo.Text);
                };
                list = combo;
                return combo;
            }

            TextBox box = new TextBox { Dock = DockStyle.Fill };
            box.Enter += (sender, e) => _grid.Select(Enumerator);
            text = box;
            if (_feel == PropertyFeel.Text)
            {
                box.Leave += (sender, e) => CommitText();
                box.KeyDown += (sender, e) =>
                {
                    if (e.KeyCode == Keys.Enter)
                        CommitText();
                };
                return box;
            }

            box.ReadOnly = true;
            Button button = new Button { Text = "...", Dock = DockStyle.Right, Width = 28 };
            button.Click += (sender, e) => _grid.ButtonClicked(Enumerator);
            Panel panel = new Panel();
            panel.Controls.Add(box);
            panel.Controls.Add(button);
            return panel;
        }

        private void CommitText()
        {
            if (_text.Text != Value.DisplayString)
                _grid.CommitEdit(Enumerator, _text.Text);
        }
    }

    /// <summary>
    /// The value of a property: the bound member, converted by its TypeConverter between the
    /// stored value and the text shown.
    /// </summary>
    public class PropertyValue
    {
        private readonly Property _owner;
        private readonly object _container;
        private readonly PropertyDescriptor _descriptor;
        private readonly Context _context;

        internal PropertyValue(Property owner, object container, PropertyDescriptor descriptor)
        {
            _owner = owner;
            _container = container;
            _descriptor = descriptor;
            _context = new Context(container, descriptor);
        }

        /// <summary>
        /// The text shown for the value.
        /// </summary>
        public string DisplayString
        {
            get { return _descriptor.Converter.ConvertToString(_context, CultureInfo.CurrentCulture, _descriptor.GetValue(_container)); }
        }

        /// <summary>
        /// Writes the value to the bound member (a string goes through the converter first) and
        /// shows it; PropertyChanged is not raised.
        /// </summary>
        public void SetValue(object value)
        {
            string text = value as string;
            if (text != null && _descriptor.Converter.CanConvertFrom(_context, typeof(string)))
                value = _descriptor.Converter.ConvertFromString(_context, CultureInfo.CurrentCulture, text);
            _descriptor.SetValue(_container, value);
            _owner.ShowValue();
        }

        /// <summary>
        /// What the converter sees: the object the property is bound to.
        /// </summary>
        private class Context : ITypeDescriptorContext
        {
            internal Context(object instance, PropertyDescriptor descriptor)
            {
                Instance = instance;
                PropertyDescriptor = descriptor;
            }

            public IContainer Container
            {
                get { return null; }
            }

            public object Instance { get; private set; }

            public PropertyDescriptor PropertyDescriptor { get; private set; }

            public void OnComponentChanged()
            {
            }

            public bool OnComponentChanging()
            {
                return true;
            }

            public object GetService(Type serviceType)
            {
                return null;
            }
        }
    }

    public class PropertyChangedEventArgs : EventArgs
    {
        public PropertyChangedEventArgs(PropertyEnumerator propEnum)
        {
            PropertyEnum = propEnum;
        }

        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    public class PropertyButtonClickedEventArgs : EventArgs
    {
        public PropertyButtonClickedEventArgs(PropertyEnumerator propEnum)
        {
            PropertyEnum = propEnum;
        }

        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    public class DisplayedValuesNeededEventArgs : EventArgs
    {
        public DisplayedValuesNeededEventArgs(PropertyEnumerator propEnum)
        {
            PropertyEnum = propEnum;
        }

        public PropertyEnumerator PropertyEnum { get; private set; }

        /// <summary>
        /// The texts the list offers, set by the handler.
        /// </summary>
        public string[] DisplayedValues { get; set; }
    }
}
