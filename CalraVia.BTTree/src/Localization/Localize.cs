using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.BTTree.Localization
{
  /// <summary>
  /// Static holder of the texts of the tree: the master table of the program and the tree's own
  /// table. GetString looks a key up in the tree's table first, then in the master's.
  /// </summary>
  class Localize
  {
    private static TxtResourceManager _master;
    private static TxtResourceManager _bttreeResourceManager;

    internal static TxtResourceManager Master
    {
      get { return _master; }
      set { _master = value; }
    }

    internal static TxtResourceManager BttreeResourceManager
    {
      get { return _bttreeResourceManager; }
      set { _bttreeResourceManager = value; }
    }

    /// <summary>
    /// Return the string for key
    /// </summary>
    internal static string GetString(string key)
    {
      return BTUtil.GetStringFromMultipleDictionary(key, _master, _bttreeResourceManager);
    }
  }
}
