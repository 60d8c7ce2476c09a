using System.Runtime.InteropServices;

namespace SeedMathLibv13
{
    [ClassInterface(ClassInterfaceType.None)]
    public partial class FIR : _FIR
    {
        private int _NrFreqPoints = 0;

        const double M_PI = 3.14159265358979323846;

        private int _Seed;
        private double[] fCoeff;
        private double[] fResFreq;
        private double[] fResMagn;
        private double[] fResPhase;
        private double[] fResMagnLinear;//just the linear value for frequency response plotting
        private int fLatency; //this is something that doesn't change once the FIR is made
        private int Fs;
        private EQFIR _TargetCurve;

        private int _NrPF = 0;

        private int[] MIR_TapsTable1024, MIR_TapsTableLowLatency1024;
    }
}
