/*
 * Defines an abstract module base whose subclasses must expose an exception-reporting event.
 */
namespace CalraVia.GUIMasterCommon
{
	public delegate void ErrorCollectedEventHandler(object sender, System.Exception exception);

	public abstract class GUIMasterModule
	{
		public abstract event ErrorCollectedEventHandler ErrorCollected;
	}
}
