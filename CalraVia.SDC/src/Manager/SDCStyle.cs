/*
 * Declares a page-change callback that receives a page number, and a style enum whose named styles
 * are distinct single bits.
 */
using CalraVia.SDC.Model;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;

namespace CalraVia.SDC.Manager
{
    internal delegate bool PageChangingEventHandler(int pageNumber);
    enum SDCStyle
    {
        Unknown = 0,
        SingleStep = 1 << 0,
        Tab = 1 << 1,
        Wizard = 1 << 2
    }
}
