/*
 * Declares feeder enumerations: program status, a graded error level carried by
 * RssFeedingException, and an obsolete counting interface.
 */
using System;
namespace Alsario.NamaAlert.Engine.Feeder
{
    /// <summary>
    /// 現在の番組状態を表します｡
    /// </summary>
    internal enum CurrentStatus : byte
    {
        OnAir = 0,
        CommingSoon = 1,
        Closed = 2,
    }

    #region ErrorLevel

    /// <summary>
    /// Ordered by severity; ReadPage raises Intermediate when general retries run out and Heavy for
    /// XML, page-limit and connection failures.
    /// </summary>
    public enum ErrorLevel : byte
    {
        Tribial = 1,
        Light = 2,
        Intermediate = 3,
        Heavy = 4,
    }
    #endregion ErrorLevel

    #region IFeedingCounter - restricted
    /// <summary>
    /// Marked obsolete, so any use of this interface draws a warning.
    /// </summary>
    [Obsolete]
    public interface IFeedingCounter
    {
        int GetCount(int Minutes);
        int Get5MinCount();
        int Get10MinCount();
        int Get15MinCount();
        int Get30MinCount();
        int Get60MinCount();
    }
    #endregion IFeedingCounter - restricted
}
