/*
 * Lists the responses to a language change; Nothing, the first member, is the default.
 */
namespace CalraVia.GUIDirector
{
    internal enum OnChangeLanguageAction
    {
        Nothing,
        ChangeDevice
    }

}
