using System;

partial class DVDIParams
{
    /// <summary>
    /// Time in ms the channel's sweep needs to reach its start point.
    /// </summary>
    public int StartPoint(int ch)
    {
        throw new NotImplementedException();
    }
}
