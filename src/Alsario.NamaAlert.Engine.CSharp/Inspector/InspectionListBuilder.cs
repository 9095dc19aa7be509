using System.Threading;
using Alsario.NamaAlert.Engine.Feeder;
using Alsario.NamaAlert.Engine.Lists;

namespace Alsario.NamaAlert.Engine.Inspector {
    /// <summary>
    /// Reads the feed's pages from StartPage on into one InspectionList and hands it to the live
    /// list, so that programs gone from the feed are closed.
    /// </summary>
    class InspectionListBuilder {

        public InspectionListBuilder(int StartPage, InternalLiveList List, NicoLiveLiveInfoFeeder feeder) {
            this.StartPage = StartPage;
            this.PresetList_ = List;
            this.Feeder_ = feeder;
        }

        public int StartPage { get; private set; }

        /// <summary>
        /// Returns how many programs were read.
        /// </summary>
        public int Routine() {
            var Inspection = new InspectionList();
            int Count = 0;
            Feeder_.ResetPage(StartPage);
            while(true) {
                var Programs = Feeder_.ReadPage();
                if(Programs.Count == 0) {
                    break;
                }
                Inspection.Add(Programs);
                Count += Programs.Count;
                Thread.Sleep(Define.RoutineDelay);
            }
            PresetList_.Inspect(Inspection);
            return Count;
        }

        private NicoLiveLiveInfoFeeder Feeder_;
        private InternalLiveList PresetList_;
    }
}
