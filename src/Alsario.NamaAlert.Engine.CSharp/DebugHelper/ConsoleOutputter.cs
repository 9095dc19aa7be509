/*
 * Forwards debug text to Console.WriteLine through overloads marked Conditional("LOGGING"), so the
 * compiler keeps calls, and the evaluation of their arguments, only where the calling code defines
 * LOGGING.
 */
using System;

namespace Alsario.NamaAlert.Engine.DebugHelper
{
    static class ConsoleOutputter
    {
        [System.Diagnostics.Conditional("LOGGING")]
        public static void WriteLine(string Value)
        {
            Console.WriteLine(Value);
        }

        [System.Diagnostics.Conditional("LOGGING")]
        public static void WriteLine()
        {
            Console.WriteLine();
        }

        [System.Diagnostics.Conditional("LOGGING")]
        public static void WriteLine(string Format, params object[] Args)
        {
            // Args fills the numbered placeholders in Format, so {0} takes Args[0].
            Console.WriteLine(Format, Args);
        }

        [System.Diagnostics.Conditional("LOGGING")]
        public static void WriteLine(Object Value)
        {
            Console.WriteLine(Value);
        }
    }
}
