/*
 * Empty abstract base that gives protocol parameter sets a shared type.
 */
namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    abstract class ProtocolInfos
    {
        protected ProtocolInfos()
        {
        }
    }
}
