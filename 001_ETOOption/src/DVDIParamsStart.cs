partial class DVDIParams
{
    /// <summary>
    /// Time in ms to wait at each sweep point before its data is taken: the channel's settling
    /// time.
    /// </summary>
    public int StartPoint(int ch)
    {
        return settlingTime[ch];
    }
}
