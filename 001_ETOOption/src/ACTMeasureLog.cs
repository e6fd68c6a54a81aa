/*
 * Declares an empty LogFile subclass that adds nothing to its base.
 */
using ETOOption;

internal class ACTMeasureLog : LogFile
{
    public ACTMeasureLog()
    {
    }

}
