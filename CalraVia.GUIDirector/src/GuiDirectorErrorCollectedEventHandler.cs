/*
 * Defines the handler signature that carries a sender, an exception and an exit flag.
 */
using System;
    
namespace CalraVia.GUIDirector
{
    internal delegate void GuiDirectorErrorCollectedEventHandler(object sender, Exception exception, bool exit);
    
}
