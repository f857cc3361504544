namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Base of the configuration of a component, read from its element under the module XML's items.
    /// </summary>
    public class SDCComponentConfiguration
    {
    }
}
