/*
 * Extension methods converting between Unix seconds and local DateTime values, and snapping times
 * down to 30-minute frames.
 */
using System;

namespace Alsario.NamaAlert.Engine.Feeder.Util
{
    internal static class Util
    {
        /// <summary>
        /// Seconds, not ticks: the Unix epoch on the local clock (09:00 in Japan) divided by
        /// 10,000,000 ticks per second.
        /// </summary>
        static readonly long TheEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToLocalTime().Ticks / ConversionParameter;
        private const long ConversionParameter = 10000000L;
        private const long RoundParameter = 18000000000L;
        private static readonly TimeSpan FrameSpan = new TimeSpan(0, 30, 0);

        public static DateTime ToDateTime(this long UnixTime)
        {
            // Both values are whole seconds, so they are added before scaling to ticks; e.g. 0
            // gives the local equivalent of 1970-01-01 00:00 UTC.
            long TargetTick = TheEpoch + UnixTime;
            TargetTick *= ConversionParameter;
            return new DateTime(TargetTick, DateTimeKind.Local);
        }

        public static DateTime Round(this DateTime Target)
        {
            // RoundParameter is 30 minutes in ticks (30 × 60 × 10,000,000), and integer division
            // floors, so 10:47 becomes 10:30; the result has Kind Unspecified.
            return new DateTime(Target.Ticks / RoundParameter * RoundParameter);
        }

        public static DateTime NextFrameStart(this DateTime Target)
        {
            // 10:47 gives 11:00, and an exact 10:30 also gives 11:00.
            return Round(Target) + FrameSpan;
        }

        public static long ToUnixTime(this DateTime time)
        {
            // Sub-second ticks are truncated, and time is treated as local because TheEpoch is on
            // the local clock.
            long Result = time.Ticks / ConversionParameter;
            Result -= TheEpoch;
            return Result;
        }
    }
}
