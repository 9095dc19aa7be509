/*
 * Signals a failed feed read and carries an ErrorLevel with the message; the two-argument
 * constructor passes a null inner exception to the three-argument one.
 */
using System;

namespace Alsario.NamaAlert.Engine.Feeder
{
    /// <summary>
    /// RSSの読み込みに失敗したことを、その重さと共に表します。
    /// </summary>
    public class RssFeedingException : Exception
    {
        public RssFeedingException(string message, ErrorLevel level)
            : this(message, level, null)
        {
        }

        public RssFeedingException(string message, ErrorLevel level, Exception innerException)
            : base(message, innerException)
        {
            this.Level = level;
        }

        public ErrorLevel Level { get; private set; }
    }
}
