/*
 * A background thread reads the current and next reservation frames and keeps the programs marked
 * CommingSoon. Once a program's start minus AlertBefore is reached, it sends that program to the
 * parent's SendStateChanged as DetectOnAir. Between passes the thread waits on Gate_ until the
 * earliest pending alert or the reload time, and setting AlertBefore cuts that wait short. Raised_
 * keeps sent ids for the life of the instance, so a reloaded program is not sent twice.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Engine.Feeder;

namespace Alsario.NamaAlert.Engine
{
    /// <summary>
    /// 予約された放送を予約表から読み、その開始のAlertBefore前に通知元へ渡します。
    /// </summary>
    /// <remarks>
    /// The schedule of the current and the next half hour is read again every five minutes. Each
    /// program is handed on once, as a program that went on air.
    /// </remarks>
    internal class ReserveNotification : IDisposable
    {
        private static readonly TimeSpan ReloadInterval = new TimeSpan(0, 5, 0);
        private static readonly TimeSpan ErrorDelay = new TimeSpan(0, 1, 0);

        private readonly object SyncRoot_ = new object();
        private TimeSpan AlertBefore_;
        private LiveNotification Parent_;
        /// <summary>
        /// Ids already sent; read and written only on the worker thread.
        /// </summary>
        private HashSet<int> Raised_;
        private AutoResetEvent Gate_;
        private Thread Worker_;
        /// <summary>
        /// Set by Dispose on the calling thread and read by both worker loops.
        /// </summary>
        private volatile bool IsDisposed_;

        public ReserveNotification(TimeSpan alertBefore, LiveNotification parent)
        {
            AlertBefore_ = alertBefore;
            Parent_ = parent;
            Raised_ = new HashSet<int>();
            Gate_ = new AutoResetEvent(false);
            Worker_ = new Thread(ThreadProc);
            Worker_.Name = "ReserveNotificatorWorker";
            Worker_.IsBackground = true;
            // The worker starts during construction, so the first schedule read needs no separate
            // start call.
            Worker_.Start();
        }

        /// <summary>
        /// 生放送の始まる時間をどれだけ前に知らせるかを指定または返します。
        /// </summary>
        public TimeSpan AlertBefore
        {
            get
            {
                lock (SyncRoot_)
                {
                    return AlertBefore_;
                }
            }
            set
            {
                lock (SyncRoot_)
                {
                    AlertBefore_ = value;
                }
                // Wakes the worker so that the new lead time counts at once.
                Gate_.Set();
            }
        }

        private void ThreadProc()
        {
            try
            {
                while (!IsDisposed_)
                {
                    var Waiting = new List<LiveProgram>();
                    try
                    {
                        DateTime FrameStart;
                        foreach (var Set in ReserveDataFeeder.GetCurrentReserve(out FrameStart))
                        {
                            if (Set.Status == CurrentStatus.CommingSoon) Waiting.Add(Set.Program);
                        }
                        foreach (var Set in ReserveDataFeeder.GetNextReserve(out FrameStart))
                        {
                            if (Set.Status == CurrentStatus.CommingSoon) Waiting.Add(Set.Program);
                        }
                    }
                    catch (Exception)
                    {
                        // A failed read drops the partial list and retries after one minute. An
                        // interrupt swallowed by this catch still ends the loop at the while check
                        // after the delay.
                        Thread.Sleep(ErrorDelay);
                        continue;
                    }
                    DateTime Reload = DateTime.Now + ReloadInterval;
                    while (!IsDisposed_)
                    {
                        TimeSpan Before = AlertBefore;
                        DateTime Now = DateTime.Now;
                        DateTime Next = Reload;
                        var EventArgList = new List<StateChangedEventArgs>();
                        foreach (var Program in Waiting)
                        {
                            if (Raised_.Contains(Program.Id)) continue;
                            // With a start of 20:00 and an AlertBefore of 5 minutes, this gives
                            // 19:55. Before 19:55 the program only moves Next earlier, and from
                            // 19:55 on it is sent.
                            DateTime AlertTime = Program.StartDateTime - Before;
                            if (AlertTime <= Now)
                            {
                                Raised_.Add(Program.Id);
                                EventArgList.Add(new StateChangedEventArgs(InspectionResult.DetectOnAir, Program));
                            }
                            else if (AlertTime < Next)
                            {
                                Next = AlertTime;
                            }
                        }
                        if (EventArgList.Count != 0)
                        {
                            Parent_.SendStateChanged(EventArgList);
                        }
                        // The reload is checked only after sending, so alerts due at the reload
                        // moment go out before the schedule is read again.
                        if (Now >= Reload) break;
                        // Next is either Reload or an alert time later than Now, and the break
                        // above keeps Reload later than Now, so the timeout is positive.
                        Gate_.WaitOne(Next - Now, false);
                    }
                }
            }
            catch (ThreadInterruptedException) { }
        }

        public void Dispose()
        {
            // The flag ends the worker where a catch has absorbed the interrupt.
            IsDisposed_ = true;
            Worker_.Interrupt();
        }
    }
}
