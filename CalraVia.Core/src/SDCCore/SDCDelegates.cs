using System;
using System.Windows.Forms;

namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// An error caught by a component.
    /// </summary>
    public delegate void SDCErrorCollectedEventHandler(object sender, Exception exception);

    /// <summary>
    /// A dynamic node of a parameter grid changed its number of rows.
    /// </summary>
    public delegate void DynamicNodeCountChangedEventHandler(int idPublisher, string nodeId, int count, bool isModified);

    /// <summary>
    /// A parameter that labels a tree node changed its value.
    /// </summary>
    public delegate void LinkedPropertyValueChangedEventHandler(int id, string linkedNode, string value);

    /// <summary>
    /// A parameter of a node was edited.
    /// </summary>
    public delegate void PropertyModifiedEventHandler(int idPublisher, string nodeId, string linkedNode, string nodeValue);

    /// <summary>
    /// The user selected a node of a tree.
    /// </summary>
    public delegate void BTTreeNodeSelected(int idPublisher, TreeViewEventArgs e);

    /// <summary>
    /// A tree node linked to a category got a new label.
    /// </summary>
    public delegate void BTTreeLinkedNodeTextChanged(int id, string categoryId, string value);
}
