/*
 * Declares the two process modes, Normal and Economy, as an enum.
 */
namespace Alsario.NamaAlert.Engine
{
    public enum ProcessModeKind
    {
        /// <summary>
        /// Normal is first, so it is zero and the enum's default value.
        /// </summary>
        Normal,
        Economy
    }
}
