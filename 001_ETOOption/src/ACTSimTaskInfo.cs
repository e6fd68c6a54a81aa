/*
 * Pairs a registered wait handle with an ACT_SimHW parent and a text tag.
 */
using System.Threading;

internal class ACTSimTaskInfo
{
    public RegisteredWaitHandle handle;
    public ACT_SimHW parent;
    public string otherInfo;

    public ACTSimTaskInfo()
    {
        handle = null;
        parent = null;
        otherInfo = "default";
    }
}
