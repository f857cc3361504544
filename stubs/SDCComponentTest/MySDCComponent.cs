// Stand-in for the sample component SDCComponentTest of the step panel, which is not in the
// repository: its factory and configuration, and a plain component that shows a file or a folder.
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.SDCCore;

namespace SDCComponentTest
{
    /// <summary>
    /// The element mytestcomponent: path (relative to the module's base path) names a file or folder.
    /// </summary>
    public class MySDCComponentConfiguration : SDCComponentConfiguration
    {
        public MySDCComponentConfiguration(XmlNode node)
        {
            Path = node.Attributes["path"].Value;
        }

        public string Path { get; private set; }
    }

    public class MySDCComponentFactory
    {
        public SDCComponent GetSDCComponent(string basePath, SDCComponentConfiguration configuration)
        {
            return new MySDCComponent(Path.Combine(basePath, ((MySDCComponentConfiguration)configuration).Path));
        }
    }

    /// <summary>
    /// Shows the path it was given and what is in it: the names of a folder's files, the lines of a
    /// file.
    /// </summary>
    public class MySDCComponent : SDCComponent
    {
        private readonly string _path;
        private UserControl _control;
        private Label _label;
        private ListBox _content;

        public MySDCComponent(string path)
        {
            _path = path;
        }

        public override UserControl TheControl
        {
            get { return _control; }
        }

        public override void Init()
        {
            _control = new UserControl();
            _label = new Label();
            _label.Dock = DockStyle.Top;
            _label.Text = _path;
            _content = new ListBox();
            _content.Dock = DockStyle.Fill;
            _control.Controls.Add(_content);
            _control.Controls.Add(_label);
        }

        public override void Draw()
        {
            _content.Items.Clear();
            if (Directory.Exists(_path))
            {
                foreach (string file in Directory.GetFiles(_path))
                    _content.Items.Add(Path.GetFileName(file));
            }
            else if (File.Exists(_path))
            {
                _content.Items.AddRange(File.ReadAllLines(_path));
            }
        }

        public override void Dispose()
        {
            if (_control != null)
            {
                _control.Dispose();
                _control = null;
            }
        }
    }
}
