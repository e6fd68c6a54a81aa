/// <summary>
/// Carries the state passed to thread-pool wait callbacks: the registration handle, the owning
/// IVMeasure and a label. The timeout variant adds the channel that PollingProcNonPDO reads.
/// </summary>
internal class IVMeasureTaskInfo
{
    public System.Threading.RegisteredWaitHandle handle;
    public IVMeasure parent;
    public string otherInfo;
    public IVMeasureTaskInfo()
    {
        this.handle = null;
        this.parent = null;
        this.otherInfo = "default";
    }
}
internal class IVTimeoutTaskInfo
{
    public System.Threading.RegisteredWaitHandle handle;
    public IVMeasure parent;
    public string otherInfo;
    public int channel;

    public IVTimeoutTaskInfo()
    {
        this.handle = null;
        this.parent = null;
        this.otherInfo = "default";
    }
}
