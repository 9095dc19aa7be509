/*
 * Pages through on-air programs from NicoLiveLiveInfoFeeder and hands each page to an
 * InternalLiveList for inspection. The first run after construction or after RequestReInitialize
 * reads every page, pausing Define.RoutineDelay between pages, and then raises
 * FirstCrawlingCompleted. Later runs stop early when a page after the first has a rate above
 * Threshold and the following LookAhead pages do too, or when the pages run out. ReInitialize_
 * chooses between the two modes and is cleared after a full pass.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Alsario.NamaAlert.Engine.Feeder;
using Alsario.NamaAlert.Engine.Lists;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Inspector {
    class OnAirListBuilder {

        public OnAirListBuilder(int LookAhead, double Threshold, InternalLiveList List, NicoLiveLiveInfoFeeder feeder) {
            this.Feeder_ = feeder;

            this.Threshold = Threshold;
            this.LookAhead = LookAhead;
            this.PresetList_ = List;
            this.ReInitialize_ = true;
        }

        public int LookAhead { get; private set; }

        public double Threshold { get; private set; }

        public int RoutineWork() {
            return RoutineWork(PresetList_);
        }

        public int RoutineWork(InternalLiveList List) {
            // Every run starts again from the first page.
            Feeder_.ResetPage();

            // 初期化中なら全量検査
            if(ReInitialize_) {
                // 検査
                while(true) {
                    var OnAirPrograms = Feeder_.ReadPage();
                    if(OnAirPrograms.Count == 0) {
                        break;
                    }
                    List.Inspect(OnAirPrograms);
                    Thread.Sleep(Define.RoutineDelay);
                }
                // The event fires on the thread running RoutineWork, before the flag is cleared,
                // so if a handler throws the next run repeats the full pass.
                this.OnFirstCrawlingCompleted(this, EventArgs.Empty);
                ReInitialize_ = false;
            } else {
                //　通常運用時は、一定量を検査して、しきい値を超えた場合に限り、LookAhead分の深さまで検査する。
                NormalRoutine(List);
            }
            // The count is taken from the feeder after this run has read its pages.
            return Feeder_.CurrentProgramCount;
        }

        private void NormalRoutine(InternalLiveList List) {
            int Count = 0;
            for(; ; ) {
                var OnAirPrograms = Feeder_.ReadPage();
                if(OnAirPrograms.Count == 0) {
                    break;
                }
                var Rate = List.Inspect(OnAirPrograms);
                // A high rate on the first page (Count 0) never ends the scan.
                if(Rate > Threshold) {
                    // レシオに引っかかりうる場合
                    if(Count != 0 && !Overlap(List)) {
                        break;
                    }
                }
                Count++;
            }
        }

        private bool Overlap(InternalLiveList List) {
            bool Overlaped = false;
            for(int i = 0; i < LookAhead; i++) {
                var OnAirPrograms = Feeder_.ReadPage();
                // Running out of pages, or a LookAhead of zero, counts as no overlap, so
                // NormalRoutine stops.
                if(OnAirPrograms.Count == 0) {
                    Overlaped = false;
                    break;
                }

                var Rate = List.Inspect(OnAirPrograms);
                if(!(Rate > Threshold)) {
                    Overlaped = true;
                    break;
                }
            }
            return Overlaped;
        }

        public event EventHandler FirstCrawlingCompleted;

        private void OnFirstCrawlingCompleted(object sender, EventArgs e) {
            if(FirstCrawlingCompleted != null) {
                FirstCrawlingCompleted(sender, e);
            }
        }

        /// <summary>
        /// Both this method and RepressionReInitialize take effect only when the next RoutineWork
        /// starts.
        /// </summary>
        public void RequestReInitialize() {
            this.ReInitialize_ = true;
        }

        public void RepressionReInitialize() {
            this.ReInitialize_ = false;
        }

        private NicoLiveLiveInfoFeeder Feeder_;
        private InternalLiveList PresetList_;

        private bool ReInitialize_;
    }
}
