/*
 * Carries the channel, owner and wait handle into the static resistance timeout callbacks.
 */
using System.Threading;

internal class ResistanceTimeoutTaskInfo
{
	public RegisteredWaitHandle handle;

	public ResistanceMeasure parent;

	public string otherInfo;

	public int channel;

	public ResistanceTimeoutTaskInfo()
	{
		handle = null;
		parent = null;
		otherInfo = "default";
	}
}
