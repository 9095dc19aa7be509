/*
 * Declares the outcome codes an inspection list returns, and the interface for lists that classify
 * each LiveProgram and expose their latest community publish time.
 */
using System;
using System.Collections.Generic;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine
{
    internal enum InspectionResult : byte
    {
        Ignore = 0,
        DetectOnAir = 1,
        DetectOffAir = 2,
        InspectionOutOfRange = 3,
        Exists = 4,
    }
}

namespace Alsario.NamaAlert.Engine.Lists
{
    internal interface IInspectionList : IEnumerable<LiveProgram>
    {
        InspectionResult Inspect(LiveProgram InspectionTarget);
        DateTime CommunityLatestPubTime { get; }
    }
}
