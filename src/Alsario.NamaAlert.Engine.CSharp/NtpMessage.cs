/*
 * Builds a 48-byte client request for a time server and parses a server reply with the same layout
 * into typed fields. The request carries only a fixed first byte and the current UTC time as its
 * transmit timestamp in bytes 40 to 47. The constructor reads, in wire order, the packed first
 * byte and the single-byte stratum, poll and precision. It then reads two 16.16 fixed-point
 * intervals, a four-character identifier and four eight-byte timestamps.
 */
using System;

namespace Alsario.NamaAlert.Engine {
    /// <summary>
    /// タイムサーバからの送信メッセージを表現します。
    /// </summary>
    /// <see cref="http://www.openssl.org/docs/apps/ntpdate.html"/>
    /// <seealso cref="http://www.openssl.org/docs/apps/ntpdate.html"/>
    /// <seealso cref="http://gihyo.jp/dev/serial/01/operating-system/0088?page=4"/>
    /// <seealso cref="http://www.cisco.com/japanese/warp/public/68/8.html"/>
    class NtpMessage {
        public static byte[] CreateRequestMessage() {
            byte[] Message = new byte[48];
            // This first byte packs the leap indicator, version and mode in the same bit layout
            // that SetLi, SetVN and SetMode read back.
            Message[0] = 0x23;
            // NTP timestamps are in UTC, so local time is converted first; only the first 8 bytes
            // returned by ToBinary are copied.
            NtpTimeStamp Now = new NtpTimeStamp(DateTime.Now.ToUniversalTime());
            byte[] NowBin = Now.ToBinary();
            for(int i = 40; i < 48; i++) {
                Message[i] = NowBin[i - 40];
            }
            return Message;
        }

        public NtpMessage(byte[] Datas) {
            // Longer arrays are accepted, and any bytes past 48 are ignored.
            if(Datas.Length < 48) {
                throw new ArgumentException("Datas length is invalid");
            }

            //1byte目（LI、VN、Mode）
            byte FirstTerm = Datas[0];
            SetLi(FirstTerm);
            SetVN(FirstTerm);
            SetMode(FirstTerm);

            //2byte目（Stratum）
            Stratum = Datas[1];

            //3byte目（Poll）
            SetPoll(Datas[2]);

            //4byte目（Precision）
            Precision = (sbyte)Datas[3];

            //5～8byte目（Root Delay）
            SetRootDelay(Datas);

            //9～12byte目（Root Dispersion）
            SetRootDispersion(Datas);

            //13～16byte目（Reference Indentifier）
            SetReferenceIdent(Datas);

            //Timeframe
            ReferenceTimestamp = new NtpTimeStamp(Datas, 16);
            // Timestamps are eight bytes each, so the originate, receive and transmit timestamps
            // follow the reference one at offsets 24, 32 and 40.
            OriginateTimeStamp = new NtpTimeStamp(Datas, 24);
            ReceiveTimestamp = new NtpTimeStamp(Datas, 32);
            TransmitTimestamp = new NtpTimeStamp(Datas, 40);
        }

        private void SetReferenceIdent(byte[] Datas) {
            System.Text.Decoder Decoder = System.Text.Encoding.ASCII.GetDecoder();
            char[] Chars = new char[4];
            // Each of bytes 12 to 15 decodes to one ASCII character; a byte above 127 becomes a
            // replacement character.
            Decoder.GetChars(Datas, 12, 4, Chars, 0);
            ID = new string(Chars);
        }

        private void SetRootDispersion(byte[] Datas) {
            long Ticks = GetTicks(Datas, 8);
            RootDispersion = new TimeSpan(Ticks);
        }

        private void SetRootDelay(byte[] Datas) {
            long Ticks = GetTicks(Datas, 4);
            RootDelay = new TimeSpan(Ticks);
        }

        /// <summary>
        /// Reads four big-endian bytes: the first two are whole seconds and the last two a binary
        /// fraction of a second, so 0x8000 is half a second (5,000,000 ticks).
        /// </summary>
        private static long GetTicks(byte[] Datas, int StartIndex) {
            long Result = Datas[StartIndex];
            Result <<= 8;
            Result |= Datas[StartIndex + 1];
            long IntegerParts = Result * TicksPerSecond;

            Result = Datas[StartIndex + 2];
            Result <<= 8;
            Result |= Datas[StartIndex + 3];
            // Multiplying before dividing keeps precision and stays well inside long range, since
            // 65535 × 10,000,000 is far below long.MaxValue; the division truncates, so a fraction
            // of 1 gives 152 ticks.
            Result = Result * TicksPerSecond / 0x10000;
            IntegerParts += Result;
            return IntegerParts;
        }

        private void SetPoll(byte p) {
            // The poll byte is a power-of-two exponent in seconds, so 6 gives 64 seconds, or
            // 640,000,000 ticks; from 40 upward the product exceeds long.MaxValue and is clamped.
            double Sec = Math.Pow(2, p);
            Sec *= TicksPerSecond;
            if(Sec > long.MaxValue) {
                Poll = new TimeSpan(long.MaxValue);
                return;
            }
            Poll = new TimeSpan((long)Sec);
        }

        private void SetMode(byte Data) {
            // The mode is the low three bits.
            this.Mode = (ModeKind)(Data & 0x07);
        }

        private void SetVN(byte Data) {
            // The version is bits 3 to 5: mask with 0x38, then shift right by three.
            byte Version = (byte)(Data & 0x38);
            Version >>= 3;
            this.Version = Version;
        }

        private void SetLi(byte Data) {
            // The leap indicator is the top two bits.
            LI = (LeapIndicator)(Data >> 6);
        }

        private NtpMessage() {
        }

        public LeapIndicator LI { get; private set; }
        public byte Version { get; private set; }
        public ModeKind Mode { get; private set; }
        public byte Stratum { get; private set; }
        public TimeSpan Poll { get; private set; }
        public sbyte Precision { get; private set; }
        public TimeSpan RootDelay { get; private set; }
        public TimeSpan RootDispersion { get; private set; }
        public string ID { get; private set; }
        public NtpTimeStamp ReferenceTimestamp { get; private set; }
        public NtpTimeStamp OriginateTimeStamp { get; private set; }
        public NtpTimeStamp ReceiveTimestamp { get; private set; }
        public NtpTimeStamp TransmitTimestamp { get; private set; }

        /// <summary>
        /// Matches TimeSpan, which counts 10,000,000 ticks per second.
        /// </summary>
        private static long TicksPerSecond = (long)1e7;
    }
}
