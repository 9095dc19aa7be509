/*
 * Enumerations for two NTP packet header fields: the two-bit leap indicator (values 0 to 3) and
 * the three-bit association mode (values 0 to 7).
 */
namespace Alsario.NamaAlert.Engine
{
    #region LeapIndicator
    /// <summary>
    /// RFCによって定義された閏秒のアナウンス状態を表します
    /// </summary>
    internal enum LeapIndicator:byte
    {
        NoWarning = 0,
        Add = 1,
        Substract = 2,
        /// <summary>
        /// Value 3 signals that the server's clock is not synchronized.
        /// </summary>
        AlarmCondition = 3,
    }
    #endregion LeapIndicator

    #region ModeKind
    /// <summary>
    /// NTPパケットの送信目的ラベルを表します
    /// </summary>
    internal enum ModeKind : byte
    {
        Reserved = 0,
        SymmetricActive = 1,
        SymemetricPassive = 2,
        /// <summary>
        /// A client sets mode 3 in its request, and a server answers with mode 4.
        /// </summary>
        Client = 3,
        Server = 4,
        Broadcast = 5,
        ReservedForNTP = 6,
        ReservedPrivate = 7,
    }
    #endregion ModeKind
}
