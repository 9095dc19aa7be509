/*
 * Holds a station id and caster as an immutable pair, rejecting null or blank values at
 * construction. Every equality path (both Equals overloads and !=) routes through operator ==,
 * which compares both strings, and the hash code combines the same two fields, so instances behave
 * as value keys in sets and dictionaries.
 */
namespace Alsario.NamaAlert.Engine.CommunicationControl
{
    using System;

    /// <summary>
    ///     放送局の情報を保持するクラス
    /// </summary>
    internal class LiveInfo : IEquatable<LiveInfo>
    {
        /// <summary>
        ///     StationId 情報を取得する
        /// </summary>
        public string StationId { get; private set; }

        /// <summary>
        ///     Caster 情報を取得する
        /// </summary>
        public string Caster { get; private set; }

        public LiveInfo(string StationId, string Caster)
        {
            if (StationId == null) { throw new ArgumentNullException("StationId"); }
            if (Caster == null) { throw new ArgumentNullException("Caster"); }
            // Whitespace-only input such as " " trims to length 0 and is rejected, but the stored
            // values stay untrimmed, so " a" and "a" are different.
            if (StationId.Trim().Length == 0 || Caster.Trim().Length == 0) { throw new System.ArgumentException("StationId､Casterのいずれかもしくは両方が不正です｡"); }

            this.StationId = StationId;
            this.Caster = Caster;
        }

        /// <summary>
        ///     オブジェクトの値どうしが等しいかを評価する
        /// </summary>
        /// <param name="obj">比較するオブジェクト</param>
        /// <returns>値が等しい場合はtrue｡そうでなければfalse｡</returns>
        public override bool Equals(object obj)
        {
            if (obj == null) { return false; }
            // An exact type match excludes subclasses, so a.Equals(b) and b.Equals(a) always
            // agree.
            if (obj.GetType() != typeof(LiveInfo)) { return false; }

            // The cast makes the compiler pick the LiveInfo operator == rather than reference
            // comparison.
            return this == (LiveInfo)obj;
        }

        public override int GetHashCode()
        {
            // Equal field values give equal hashes, as == requires; swapped values (Caster "a",
            // StationId "b" versus the reverse) merely collide.
            return this.Caster.GetHashCode() ^ this.StationId.GetHashCode();
        }

        public override string ToString()
        {
            return string.Format("StationId:{0} Caster:{1}", this.StationId, this.Caster);
        }

        /// <summary>
        ///     ２つの LiveInfo インスタンスの値が等しいかを評価する
        /// </summary>
        /// <param name="Lp">左辺値</param>
        /// <param name="Rp">右辺値</param>
        /// <returns>値が等しい場合はtrue｡そうでなければfalse｡</returns>
        public static bool operator == (LiveInfo Lp, LiveInfo Rp)
        {
            // Casting to object makes these reference null checks instead of recursive calls into
            // this operator.
            if ((object)Lp == null && (object)Rp == null) { return true; }
            if ((object)Lp == null || (object)Rp == null) { return false; }
            // String == is ordinal and case-sensitive.
            return (Lp.Caster == Rp.Caster) && (Lp.StationId == Rp.StationId);
        }

        /// <summary>
        ///     ２つの LiveInfo インスタンスの値が等しくないかを評価する
        /// </summary>
        /// <param name="Lp">左辺値</param>
        /// <param name="Rp">右辺値</param>
        /// <returns>値が等しくない場合はtrue｡そうでなければfalse｡</returns>
        public static bool operator !=(LiveInfo Lp, LiveInfo Rp)
        {
            return !(Lp == Rp);
        }

        /// <summary>
        ///     引数で指定されたオブジェクトが現在のオブジェクトと等しいかどうかを示す値を返します。
        /// </summary>
        /// <param name="other">比較するオブジェクト</param>
        /// <returns>指定されたオブジェクトが現在のオブジェクトと等しい場合は true、それ以外の場合は false</returns>
        public bool Equals(LiveInfo other)
        {
            // A null other falls to the second null check above and returns false.
            return this == other;
        }
    }

}
