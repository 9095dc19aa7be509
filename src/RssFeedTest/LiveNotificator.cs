/*
 * Runs a background thread that waits on a gate and has an OnAirDetector run its routine. In
 * Normal mode it then waits again and checks the detector's buffer against a fresh
 * ExistsInspectorList. Items reported through DetecteOnAir go to an on-air queue. Buffered items
 * classed Deleted leave the detector for an off-air queue, and callers drain both queues with
 * ReadOnAir and ReadOffAir. Mode changes set the detector's DeleteMode and can ask for an
 * initializing detection pass. The AutoResetEvent paces each wait, and setting it ends a wait
 * early when leaving Suspend or disposing.
 */
using System;
using System.Collections.Generic;

using System.Threading;

namespace RssFeedTest
{
    public class LiveNotificator : IDisposable
    {
        Thread Runner_;

        TimeSpan Interval_;
        /// <summary>
        /// Guards Interval_ between the setter and the runner's snapshot at the top of each loop.
        /// </summary>
        object IntervalSyncRoot_;

        /// <summary>
        /// Created signaled, so the runner's first wait returns at once and the first detection
        /// pass starts without a full interval.
        /// </summary>
        AutoResetEvent Gate_;

        OnAirDetector OnAir_;
        ExistsInspector Inspector_;

        ProcessMode Mode_;
        /// <summary>
        /// Guards Mode_ and IsRequestInitialize_ together; the transition methods run while it is
        /// held.
        /// </summary>
        object ModeSyncRoot_;

        /// <summary>
        /// Passed to the detector as its initialize flag: true for the first pass, cleared after
        /// each pass, and set again by some mode changes.
        /// </summary>
        bool IsRequestInitialize_;

        /// <summary>
        /// Each queue is locked on itself both by the code that fills it and by its Read method.
        /// </summary>
        Queue<FeedData> OnAirQueue_;
        Queue<FeedData> OffAirQueue_;

        /// <summary>
        /// Volatile so the runner sees Dispose's write without taking a lock.
        /// </summary>
        volatile bool IsDisposed_;


        public LiveNotificator(int OnAirLookAhead, int OffAirLookBehind, float OnAirOverlapRatio, TimeSpan Interval)
        {
            Mode_ = ProcessMode.Normal;
            ModeSyncRoot_ = new object();

            IsRequestInitialize_ = true;

            Interval_ = Interval;

            Gate_ = new AutoResetEvent(true);

            OnAir_ = new OnAirDetector(OnAirOverlapRatio, OnAirLookAhead);
            Inspector_ = new ExistsInspector(OffAirLookBehind);

            Runner_ = new Thread(ThreadMain);
            Runner_.Name = "NotificatorRunner";
            IntervalSyncRoot_ = new object();

            OffAirQueue_ = new Queue<FeedData>();
            OnAirQueue_ = new Queue<FeedData>();

            // Attached before Start, so no detection pass runs without this handler.
            OnAir_.DetecteOnAir += new EventHandler<StateChangedEventArgs>(OnAir__DetecteOnAir);

            Runner_.Start();
        }

        /// <summary>
        /// Enqueues each reported item; the lock pairs with the one in ReadOnAir, which callers may
        /// use from another thread.
        /// </summary>
        void OnAir__DetecteOnAir(object sender, StateChangedEventArgs e)
        {
            lock (OnAirQueue_) OnAirQueue_.Enqueue(e.ChangedData);
        }

        /// <summary>
        /// Runs on the background thread until Dispose sets IsDisposed_ and the gate, which ends
        /// the loop after the current wait or pass.
        /// </summary>
        void ThreadMain()
        {

            while (!IsDisposed_)
            {

                ProcessMode RecentMode = ProcessMode.Normal;
                TimeSpan RecentInterval = Interval_;
                bool IsInitialize = true;
                bool IsSuspended = false;
                // Mode and the initialize flag are read under one lock so a pass uses a matching
                // pair; later changes apply from the next loop.
                lock (ModeSyncRoot_)
                {
                    RecentMode = Mode_;
                    IsInitialize = IsRequestInitialize_;
                }
                lock (IntervalSyncRoot_)
                {
                    RecentInterval = Interval_;
                }

                switch(RecentMode)
                {
                    // Waits up to RecentInterval; a zero interval returns at once, so passes run
                    // back to back.
                    case ProcessMode.Normal:
                        Gate_.WaitOne(RecentInterval);
                        break;
                    case ProcessMode.OnAirDetectOnly:
                        // Shares the Normal wait; the two modes differ only after detection.
                        goto case ProcessMode.Normal;
                    case ProcessMode.Suspend:
                        // Suspend blocks with no timeout; leaving Suspend (or Dispose) sets the
                        // gate, which ends this wait.
                        Gate_.WaitOne();
                        // Marks the pass so that no work is done, and the loop then rereads the
                        // new mode.
                        IsSuspended = true;
                        break;
                    default: throw new Exception();
                }
                // Checked after every wait so that a wake from Dispose does no further work.
                if (IsDisposed_) break;

                if (!IsSuspended)
                {
                    Console.WriteLine("\t\t****Notificator**** RoutineProcessStart");
                    Console.WriteLine();

                    DetectOnAir(IsInitialize);

                    // Cleared only after the pass that used it, so later passes get false until a
                    // mode change requests it again.
                    lock (ModeSyncRoot_)
                    {
                        IsRequestInitialize_ = false;
                    }
                    // Only Normal inspects, and only after a second wait. With a one-minute
                    // interval: detection runs, a minute passes, inspection runs, and another
                    // minute passes before the next detection. A Set during this wait ends it
                    // early, and the inspection still runs before the loop rechecks IsDisposed_.
                    if (RecentMode == ProcessMode.Normal)
                    {
                        Console.WriteLine("****Feeder**** PageReadPer5Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage5Min().ToString("#.##"));
                        Console.WriteLine("****Feeder**** PageReadPer10Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage10Min().ToString("#.##"));
                        Console.WriteLine("****Feeder**** PageReadPer15Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage15Min().ToString("#.##"));
                        Console.WriteLine("****Feeder**** PageReadPer30Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage30Min().ToString("#.##"));
                        Console.WriteLine("****Feeder**** PageReadPer60Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage60Min().ToString("#.##"));
                        Console.WriteLine();

                        Console.WriteLine("\t\t****Notificator**** RutineProcessEnd");
                        Console.WriteLine();
                        Console.WriteLine();
                        Gate_.WaitOne(RecentInterval);
                        Console.WriteLine("\t\t****Notificator**** RoutineProcessStart");
                        Console.WriteLine();
                        ExistsInspectorList List = BuildInspector();
                        Inspect(List);
                    }
                }

                // Printed after every pass, including a wake from Suspend.
                Console.WriteLine("****Feeder**** PageReadPer5Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage5Min().ToString("#.##"));
                Console.WriteLine("****Feeder**** PageReadPer10Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage10Min().ToString("#.##"));
                Console.WriteLine("****Feeder**** PageReadPer15Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage15Min().ToString("#.##"));
                Console.WriteLine("****Feeder**** PageReadPer30Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage30Min().ToString("#.##"));
                Console.WriteLine("****Feeder**** PageReadPer60Min:{0}", NicoLiveRSSFeeder.Counter.GetAvarage60Min().ToString("#.##"));
                Console.WriteLine();

                Console.WriteLine("\t\t****Notificator**** RutineProcessEnd");
                Console.WriteLine();
                Console.WriteLine();
            }

        }


        /// <summary>
        /// Walks the detector's buffer from its start until Read returns null. Each item classed
        /// Deleted is queued for ReadOffAir and then removed from the buffer, and c counts them for
        /// the log line; Exists and OutOfRange items stay.
        /// </summary>
        void Inspect(ExistsInspectorList lst)
        {
            int c = 0;
            FeedData CurrentData = null;
            OnAir_.ResetCursor();
            while ((CurrentData = OnAir_.Read()) != null)
            {
                switch (lst.Inspect(CurrentData))
                {
                    case InspectionResult.Deleted:
                        lock (OffAirQueue_) OffAirQueue_.Enqueue(CurrentData);
                        OnAir_.DeleteCurrent();
                        c++;
                        break;
                    case InspectionResult.Exists:
                        break;
                    case InspectionResult.OutOfRange:
                        break;
                    // Any other result throws on the runner thread.
                    default: throw new Exception();

                }
            }

            Console.WriteLine("****Feeder**** {0} lives are deleted from buffer.", c);

        }

        ExistsInspectorList BuildInspector()
        {
            return Inspector_.RunRoutine();
        }

        void DetectOnAir(bool IsInitialize)
        {
            OnAir_.RunRoutine(IsInitialize);
        }


        public int OnAirLookAhead { get { return OnAir_.LookAhead; } }
        public int OffAirLookBehind { get { return Inspector_.LookBehind; } }
        public float OnAirOverlapRatio { get { return OnAir_.OverlapRatio; } }

        /// <summary>
        /// The getter reads without the lock; a new value is picked up at the next loop snapshot,
        /// not by a wait already in progress.
        /// </summary>
        public TimeSpan Interval
        {
            get
            {
                return Interval_;
            }
            set
            {
                // Any negative span is rejected; zero is accepted.
                if (value.Ticks < 0)
                {
                    throw new ArgumentOutOfRangeException("Interval");
                }
                lock (IntervalSyncRoot_)
                {
                    Interval_ = value;
                }
            }
        }

        public ProcessMode Mode
        {
            get
            {
                return Mode_;
            }
            set
            {
                // An unchanged value returns before the lock and does not reach the transition
                // methods.
                if (Mode_ == value)
                {
                    return;
                }
                ProcessMode RecentMode;
                lock (ModeSyncRoot_)
                {
                    RecentMode = Mode_;
                    Mode_ = value;
                    // EvaluateMode gets the old mode while Mode_ already holds the new one, so
                    // each transition method sees both.
                    EvaluateMode(RecentMode);
                }
            }
        }

        /// <summary>
        /// Dispatches on the old mode; each ChangeFrom method then switches on the new Mode_.
        /// </summary>
        void EvaluateMode(ProcessMode Recent)
        {

            switch (Recent)
            {
                case ProcessMode.Normal:
                    ChangeFromNormal();
                    break;
                case ProcessMode.OnAirDetectOnly:
                    ChangeFromOnAirDetectOnly();
                    break;
                case ProcessMode.Suspend:
                    ChangeFromSuspend();
                    break;
                default: throw new Exception();
            }
        }

        /// <summary>
        /// Leaving Suspend sets the detector's delete mode for the new mode, requests an
        /// initializing pass and sets the gate, because the runner is blocked with no timeout.
        /// </summary>
        void ChangeFromSuspend()
        {
            switch (Mode_)
            {
                case ProcessMode.OnAirDetectOnly:
                    OnAir_.Mode = DeleteMode.AutoDelete;

                    IsRequestInitialize_ = true;
                    // Set wakes the thread blocked in the suspend wait; that wait takes the signal,
                    // so the resumed thread then waits a full interval before its first run.
                    Gate_.Set();

                    break;
                case ProcessMode.Normal:
                    OnAir_.Mode = DeleteMode.InspectedDelete;
                    IsRequestInitialize_ = true;
                    Gate_.Set();

                    break;
                case ProcessMode.Suspend:
                    break;
                default: throw new Exception();
            }
        }

        /// <summary>
        /// Moving to Normal switches the detector to InspectedDelete and requests an initializing
        /// pass without setting the gate, so it takes effect after the current wait. Moving to
        /// Suspend changes nothing here; the runner blocks once it next reads the mode.
        /// </summary>
        void ChangeFromOnAirDetectOnly()
        {
            switch (Mode_)
            {
                case ProcessMode.Normal:
                    OnAir_.Mode = DeleteMode.InspectedDelete;
                    IsRequestInitialize_ = true;
                    break;
                case ProcessMode.OnAirDetectOnly:
                    break;
                case ProcessMode.Suspend:
                    break;
                default: throw new Exception();
            }
        }

        /// <summary>
        /// Moving to OnAirDetectOnly switches the detector to AutoDelete without an initializing
        /// pass; moving to Suspend leaves the detector as it is.
        /// </summary>
        void ChangeFromNormal()
        {
            switch (Mode_)
            {
                case ProcessMode.Normal:
                    break;
                case ProcessMode.OnAirDetectOnly:
                    OnAir_.Mode = DeleteMode.AutoDelete;
                    break;
                case ProcessMode.Suspend:
                    break;
                default: throw new Exception();
            }
        }


        /// <summary>
        /// Returns null when empty. The queues are filled by the runner thread, and each is
        /// locked on itself on both sides.
        /// </summary>
        public FeedData ReadOnAir()
        {
            lock (OnAirQueue_)
            {
                if (OnAirQueue_.Count == 0)
                {
                    return null;
                }
                else
                {
                    return OnAirQueue_.Dequeue();
                }
            }
        }

        /// <summary>
        /// Filled only by Inspect, so items arrive here only from passes that started in Normal
        /// mode.
        /// </summary>
        public FeedData ReadOffAir()
        {
            lock (OffAirQueue_)
            {
                if (OffAirQueue_.Count == 0)
                {
                    return null;
                }
                else
                {
                    return OffAirQueue_.Dequeue();
                }
            }
        }

        #region IDisposable メンバ

        /// <summary>
        /// Sets the flag before the gate so the woken runner sees it, and joins before Close so the
        /// handle is not closed under a waiting thread. Blocks until any pass in progress finishes.
        /// </summary>
        public void Dispose()
        {
            IsDisposed_ = true;
            Gate_.Set();
            Runner_.Join();
            Gate_.Close();
        }

        #endregion
    }
}
