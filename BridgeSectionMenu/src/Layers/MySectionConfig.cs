/*
 * Compile-time constants for orthogonal locking, small X and Y grip steps, and the hit-test
 * threshold.
 */
namespace BridgeSectionMenu.Layers
{
    public static class MySectionConfig
    {
        public const bool OrthogonalLockEnabled = true;

        public const double GripStepXSmall = 0.01;
        public const double GripStepYSmall = 0.1;
        public const double HitTestThresholdModel = 4.0;
    }
}
