/// <summary>
/// Combines two floats into one; PhaseDelayCombiner divides phase_angle by 360 times freq, working
/// in double before casting back to float.
/// </summary>
internal abstract class BinaryFloatCombiner
{
        public abstract float Combine(float f1, float f2);
}

internal class PhaseDelayCombiner : BinaryFloatCombiner
{
        public override float Combine(float phase_angle, float freq) {
            // For example, 90 and 50 give 90 / 18000 = 0.005. A freq of 0 yields infinity rather
            // than an exception, because the division is done in double.
            return ( (float)( phase_angle/(freq*360.0) ) );
        }
}
