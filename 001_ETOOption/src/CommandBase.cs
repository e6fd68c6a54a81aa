/*
 * Base for commands: each instance takes the object returned by ACTApplication.Instance() when
 * built, subclasses supply the sequence and measurement runs, and LoadParams stores a parameters
 * object. Dispose and the finalizer both drop the application and parameter references, and
 * Dispose also suppresses finalization.
 */
using System;
using System.ComponentModel;
using System.IO.Ports;

using ETOOption;

public abstract class CommandBase : IDisposable
{
    public ACTApplication app;

    private CommandParamsBase cParams;
    public abstract int RunSeqCommand();
    public abstract int RunMeasure();
    public abstract void StopMeasure();
    public abstract int AbortMeasure(int queryAbort);

    public virtual event PropertyChangedEventHandler PropertyChanged;

    public CommandBase()
    {
        app = ACTApplication.Instance();
    }
    ~CommandBase()
    {
        Dispose(false);
    }

    public void OnPropertyChanged(string propertyName)
    {
        // Reading the delegate into a local first means an unsubscribe on another thread between
        // the null check and the call can't leave a null delegate to invoke.
        PropertyChangedEventHandler handler = PropertyChanged;
        if (handler != null)
        {
            handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public virtual void LoadParams(CommandParamsBase commandParams)
    {
        cParams = commandParams;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
        if (disposing)
        {
            app = null;
            cParams = null;
        }
        else
        {
            app = null;
            cParams = null;
        }
    }
}
