/*
 * Provides no-op logging calls: Conditional("LOGGING") removes each call, including its argument
 * evaluation, from callers compiled without that symbol.
 */
using System.Diagnostics;
namespace Alsario.NamaAlert.Engine.Logging
{
	/// <summary>
	/// The debugger steps over these methods instead of entering them.
	/// </summary>
	[DebuggerStepThrough]
	public static class Logger
	{		
		[Conditional("LOGGING")]
		public static void PushElement(string Name)
		{
		}
		[Conditional("LOGGING")]
		public static void PopElement()
		{
		}
		[Conditional("LOGGING")]
		public static void WriteElement(string Name, string Value)
		{
		}
		[Conditional("LOGGING")]
		public static void Close()
		{
 
		}
	}
}
