/*
 * Immutable pair of a broadcast program and the status it had when it was read, as built by the
 * reserve feed parser.
 */
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Feeder {
    class LiveProgramSet {

        public LiveProgramSet(LiveProgram Program, CurrentStatus Status) {
            this.Program = Program;
            this.Status = Status;
        }

        public LiveProgram Program { get; private set; }

        public CurrentStatus Status { get; private set; }
    }
}
