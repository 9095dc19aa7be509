/*
 * Counts events per minute and sums the newest finished minutes over a window of up to sixty.
 * IncrementCount adds to a running bucket for the minute in progress. Once at least one whole
 * minute has passed since that bucket started, it pushes the bucket into a fixed ring of sixty
 * counts and pads skipped minutes with zeros. GetCount walks the ring from the newest bucket
 * towards older ones. A ReaderWriterLock lets several readers sum at once while an increment holds
 * exclusive access.
 */
using System;

namespace Alsario.NamaAlert.Engine.Feeder {
    /// <summary>
    /// ニコニコ公式生放送の登録数を数える為のクラスです。
    /// <para>
    /// 1分毎にクロールした結果をカウントし、最新60分に登録された放送数を習得することが出来ます。
    /// </para>
    /// </summary>
    [Obsolete]
    internal class FeedingCounter : IFeedingCounter {
        private const int MaxCount = 60;
        private static readonly TimeSpan Resolution = new TimeSpan(0, 1, 0);

        public FeedingCounter() {
            // All sixty slots start at zero, so sums taken before an hour of data has built up
            // simply include zeros.
            InnerList_ = new CircularLinkedList<int>(MaxCount, 0);
            Buffer_ = 0;
            Pivot_ = DateTime.MinValue;
            Lock_ = new System.Threading.ReaderWriterLock();
        }

        /// <summary>
        /// 今回の解析で登録された企画放送の数を１増やします。
        /// </summary>
        public void IncrementCount() {
            Lock_.AcquireWriterLock(System.Threading.Timeout.Infinite);
            try {
                // The first call only starts the clock.
                if(Pivot_ == DateTime.MinValue) {
                    Pivot_ = DateTime.Now;
                    Buffer_++;
                    return;
                }
                var CurrentTime = DateTime.Now;
                // Gap is the number of whole minutes since the bucket started, truncated: a pivot
                // of 10:00:00 and a call at 10:02:30 give 1,500,000,000 ticks over 600,000,000, so
                // Gap is 2.
                var Gap = CurrentTime.Ticks - Pivot_.Ticks;
                Gap = Gap / Resolution.Ticks;
                if(Gap == 0) {
                    Buffer_++;
                    return;
                }
                // With Gap 2 this stores the finished bucket and then one zero for the minute with
                // no calls; the new bucket starts at 1 for this call, and its clock restarts at
                // the current time rather than on a minute boundary.
                InnerList_.AddFirst(Buffer_);
                for(int i = 1; i < Gap; i++) {
                    InnerList_.AddFirst(0);
                }
                Buffer_ = 1;
                Pivot_ = CurrentTime;
            } finally {
                Lock_.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// The running Buffer_ is not included, so the result covers only completed buckets; a
        /// Minutes value outside 1 to 60 throws inside the try, so the reader lock is still
        /// released.
        /// </summary>
        public int GetCount(int Minutes) {
            Lock_.AcquireReaderLock(System.Threading.Timeout.Infinite);
            try {
                if(Minutes < 1 || Minutes > MaxCount) {
                    throw new ArgumentOutOfRangeException("Minutes");
                }

                int Result = 0;
                var Buffer = InnerList_.First;
                for(int i = 0; i < Minutes; i++) {
                    Result += Buffer.Value;
                    Buffer = Buffer.Next;
                }

                return Result;
            } finally {
                Lock_.ReleaseReaderLock();
            }
        }

        public int Get5MinCount() {
            return GetCount(5);
        }

        public int Get10MinCount() {
            return GetCount(10);
        }

        public int Get15MinCount() {
            return GetCount(15);
        }

        public int Get30MinCount() {
            return GetCount(30);
        }

        public int Get60MinCount() {
            return GetCount(MaxCount);
        }

        private CircularLinkedList<int> InnerList_;
        private DateTime Pivot_;
        private int Buffer_;
        private System.Threading.ReaderWriterLock Lock_;

        /// <summary>
        /// Fixed-size ring where adding never allocates: the oldest node is reused as the new first
        /// one.
        /// </summary>
        private class CircularLinkedList<T> {
            public CircularLinkedList(int Size, T InitialValue) {
                if(Size < 1) {
                    throw new ArgumentOutOfRangeException("Size");
                }
                var Nodes = new CircularLinkedListNode<T>[Size];
                for(int i = 0; i < Size; i++) {
                    Nodes[i] = new CircularLinkedListNode<T>(InitialValue, null, null);
                    if(i != 0) {
                        Nodes[i].Previous = Nodes[i - 1];
                    }
                }
                // Closes the ring in both directions: the first node's Previous is the last node,
                // and the last node's Next is the first.
                Nodes[0].Previous = Nodes[Size - 1];
                for(int i = 0; i < Size - 1; i++) {
                    Nodes[i].Next = Nodes[i + 1];
                }
                Nodes[Size - 1].Next = Nodes[0];
                First = Nodes[0];
                Last = Nodes[Size - 1];
            }

            public CircularLinkedListNode<T> First { get; private set; }

            public CircularLinkedListNode<T> Last { get; private set; }

            /// <summary>
            /// Following Next from First goes from newest to oldest, and Last is the oldest. Adding
            /// moves First back onto Last, overwriting the oldest value, and Last steps one node
            /// back, so the ring always holds exactly Size values.
            /// </summary>
            public void AddFirst(T Value) {
                First = Last;
                Last = Last.Previous;
                First.Value = Value;
            }
        }

        private class CircularLinkedListNode<T> {
            internal CircularLinkedListNode(T Value, CircularLinkedListNode<T> Next, CircularLinkedListNode<T> Previous) {
                this.Value = Value;
                this.Next = Next;
            }

            public T Value { get; set; }

            public CircularLinkedListNode<T> Next { get; internal set; }

            public CircularLinkedListNode<T> Previous { get; internal set; }
        }
    }
}
