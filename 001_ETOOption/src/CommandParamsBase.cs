/*
 * Base for command parameter sets: each instance takes the object from ACTApplication.Instance(),
 * raises PropertyChanged for bindings and links to a CommandBase through the public command field.
 * LoadParams hands this object to that command's LoadParams, so command has to be set first.
 * Subclasses provide cloning, the mnemonic, toolbar, editor and file strings, command-string
 * parsing and the run, stop and abort calls.
 */
using System;
using System.ComponentModel;

using ETOOption;

public abstract class CommandParamsBase : IDisposable, INotifyPropertyChanged
{
    public ACTApplication app;
    public CommandBase command;

    public abstract CommandParamsBase Clone();
    public abstract string GetMnemonic();
    public abstract string GetToolbarString();
    public abstract int RunSeqCommand(string @params);
    public abstract int RunMeasure();
    public abstract void StopMeasure();
    public abstract int AbortMeasure(int queryAbort);
    public abstract string GetFileString();
    public abstract string GetEditorString();
    public abstract int ParseCommandString(string cmd);

    public virtual event PropertyChangedEventHandler PropertyChanged;

    public CommandParamsBase()
    {
        app = ACTApplication.Instance();
    }

    ~CommandParamsBase()
    {
        Dispose(false);
    }

    public CommandParamsBase op_Assign(CommandParamsBase b)
    {
        return this;
    }

    public void OnPropertyChanged(string propertyName)
    {
        PropertyChangedEventHandler handler = PropertyChanged;
        if (handler != null)
        {
            handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public void LoadParams()
    {
        // Throws NullReferenceException if command was never assigned.
        command.LoadParams(this);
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
            command = null;
        }
        else
        {
            app = null;
            command = null;
        }
    }
    /// <summary>
    /// This constructor doesn't chain to the parameterless one, so app stays null and prms is not
    /// read.
    /// </summary>
    public CommandParamsBase(CommandParamsBase prms) { }
}
