// Stand-in for the outside hardware-control library that 001_ETOOption's SromManager imports
// (VELDADEX_Core.HWControl.NodeVars9RCMWrapper): only the SROM datum kinds it compares against.
namespace VELDADEX_Core.HWControl
{
    public static class NodeVars9RCMWrapper
    {
        /// <summary>Kind of value held by one SROM entry.</summary>
        public enum ENodeSromDatumType
        {
            NSDT_CHAR, NSDT_SHORT, NSDT_INT, NSDT_LONG, NSDT_UINT, NSDT_FLOAT, NSDT_DOUBLE, NSDT_BOOL, NSDT_STRING
        }
    }
}
