/*
 * Declares two native entry points in phint.dll: one applies Improcoptions to a raw pixel buffer
 * described by a Bmih header, and one writes a Time64 as text.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace DllInterface
{
    public class Phint
    {
        /// <summary>
        /// pPixel is a raw pointer, so callers need an unsafe context and a buffer that stays fixed
        /// during the call.
        /// </summary>
        [DllImport("phint.dll", EntryPoint = "PhImProc")]
        public static extern unsafe void PhImProc(ref Bmih pBMIH, void* pPixel, ref Improcoptions pOpt);

        [DllImport("phint.dll", EntryPoint = "PhfPrintTime64")]
        public static extern void PhfPrintTime64(StringBuilder szTime, ref Time64 pt);
    }
}
