/*
 * Declares an empty interface that COM clients bind to late, through IDispatch only.
 */
using System.Runtime.InteropServices;

namespace SeedMathLibv13
{
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _FIR
    {
    }
}
