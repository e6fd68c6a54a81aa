/*
 * Runs resistance measurements on channels 0 and 1. RunMeasure queues RunMeasureRequest with the
 * measurement handler. When that request runs, it resets parameters that are not held, may enter
 * setup mode, and then acts on each channel's runMode: it writes parameters through
 * SetMeasureParameters and starts acquisition through StartMeasure. StartMeasure subscribes
 * MeasureReadyCallback to the hardware's ready event. That callback counts readings and decides
 * when a channel, or the whole measurement, is torn down. The static stop flags are shared with
 * the static timeout callbacks, which receive a ResistanceTimeoutTaskInfo as state. Those
 * callbacks abort with Error status once both channels have requested a stop.
 */
using ElectricalTransport;
using ETOOption;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

internal partial class ResistanceMeasure : MeasureBase
{
	/// <summary>
	/// Each ready callback, stop and abort sets these events. They can be null, so every Set goes
	/// through a null check.
	/// </summary>
	private AutoResetEvent signalTimeoutThreadEventCh1;

	private AutoResetEvent signalTimeoutThreadEventCh2;

	/// <summary>
	/// When a wait ends with timedOut false, the timeout callbacks read this mode and unregister
	/// the channel's handle only if it is SIGNALLED.
	/// </summary>
	public TIMER_MODE timerModeCh1;

	public TIMER_MODE timerModeCh2;

	private ResistanceParams resParams;

	/// <summary>
	/// Static, so the static timeout callbacks can read and write it; true means the channel has
	/// asked to stop. The constructor sets both flags true, and StartMeasure clears only the
	/// started channel's flag. So when only channel 0 runs, channel 1 already counts as stopped,
	/// and channel 0 stopping alone meets the both-stopped test.
	/// </summary>
	private static bool requestStopMeasureCh1;

	private static bool requestStopMeasureCh2;

	/// <summary>
	/// Set to 1 on the first request, then raised by one on every request.
	/// </summary>
	private static int resMeasureCount;

	public ResistanceMeasure()
	{
		// If anything before the flag is set throws, the finally block calls Dispose(true) on the
		// partly built object.
		bool constructed = false;
		try
		{
			requestStopMeasureCh1 = true;
			requestStopMeasureCh2 = true;
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				Dispose(true);
			}
		}
	}

	/// <summary>
	/// Marshals the bool return value as a single byte.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	public override bool SetMeasureParameters(int ch)
	{
		// The checked block makes integer overflow throw OverflowException instead of wrapping.
		checked
		{
			raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Setting Resistance Measure Parameters--");
			Thread.Sleep(200);
			// IV waveform 4 and measurement mode 0 are written before the channel parameters, with
			// pauses of 200, 200 and 1500 ms between the steps.
			bool ok = actHW.SelectIVWaveform(4);
			Thread.Sleep(200);
			if (ok)
			{
				ok = actHW.SetACTMeasurementMode(0);
			}
			Thread.Sleep(1500);
			float setpoint = resParams.get_Amplitude(ch);
			int range = 0;
			// For wire setup 1, the current setpoint is ten times the amplitude (amplitude 0.5
			// gives 5). The range is forced to 6 while the base class writes parameters and is
			// restored afterwards, even if a write failed.
			if (resParams.get_WireSetup(ch) == 1)
			{
				range = resParams.get_Range(ch);
				setpoint = resParams.get_Amplitude(ch) * 10f;
				resParams.set_Range(ch, 6);
			}
			if (ok)
			{
				ok = base.SetMeasureParameters(ch);
				if (ok)
				{
					ok = actHW.SetACCurrentSetpoint(ch, setpoint);
				}
			}
			if (resParams.get_WireSetup(ch) == 1)
			{
				resParams.set_Range(ch, range);
			}
			// Restarts the reading count that MeasureReadyCallback compares against MeasureCount.
			measureNumber[ch] = 0;
			if (ok)
			{
				ok = actHW.SetDCCurrentSetpoint(ch, 0f);
				if (ok)
				{
					// High-impedance drive is enabled for every wire setup except 1. Each write in
					// this chain runs only if all earlier ones succeeded, so the method returns
					// false at the first failure.
					ok = actHW.SetCurrentDriveHiZEnabled(ch, resParams.get_WireSetup(ch) != 1);
					if (ok)
					{
						ok = actHW.SetLowZCorrectionEnabled(ch, enabled: false);
						if (ok)
						{
							ok = actHW.SetCurrentDriveEnabled(ch, enabled: true);
						}
					}
				}
			}
			return ok;
		}
	}

	public void StartMeasure(int ch)
	{
		MeasureStatus = MeasureStatusType.Measuring;
		measureNumber[ch] = 0;
		// Only channels 0 and 1 have a stop flag to clear.
		if (ch == 0)
		{
			requestStopMeasureCh1 = false;
		}
		else if (ch == 1)
		{
			requestStopMeasureCh2 = false;
		}
		bool ok = true;
		bool excitationPersistant = resParams.excitationPersistant[0] || resParams.excitationPersistant[1];
		// The mode writes are skipped only when parameters are held and excitation persists on
		// either channel.
		if (!resParams.holdParams || !excitationPersistant)
		{
			Thread.Sleep(200);
			ok = actHW.SetMeasureMode(ch, 0);
			Thread.Sleep(500);
			if (ok)
			{
				ok = actHW.SetACTMeasurementMode(0);
			}
		}
		if (ok)
		{
			raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Resistance Setup Complete Starting Measure--");
			grabber[ch] = true;
			MeasurementHandler.Instance.MeasureRunning = true;
			checked
			{
				if (isSequenceCommand)
				{
					MeasurementHandler.Instance.SequenceMeasureRunning = true;
				}
				// Handlers are attached only while no channel is measuring yet. A second channel
				// starting while the first runs shares the existing subscription instead of adding
				// a duplicate.
				if (!(measuring[0] || measuring[1]))
				{
					raise_LogMessageItem((uint)LoggingSeverity.Debug, "Adding HW typed ready callbackfor resistance measure.");
					actHW.OnTypedReady += MeasureReadyCallback;
					// The grabber stores data and forwards it to the application callback only for
					// AutoSave or sequence runs.
					if (!resParams.AutoSave && !isSequenceCommand)
					{
						if (!resParams.AutoSave)
						{
							grabber.StoreData = false;
						}
					}
					else
					{
						raise_LogMessageItem((uint)LoggingSeverity.Debug, "Adding grabber typed ready callback for resistance measure.");
						grabber.StoreData = true;
						grabber.retrievedHandler += app.GrabberCallback;
						grabber[ch] = true;
					}
				}
				// The timeout is started only when the channel goes from idle to measuring.
				if (!measuring[ch])
				{
					StartTimeout((uint)ch);
				}
				measuring[ch] = true;
			}
		}
		else
		{
			// Failure path: callbacks are switched off and the pending measure request is reset
			// without starting anything.
			actHW.SetCallbackMode(0);
			raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameters successfully written, aborting Resistance measurement.");
			measureStopped = true;
			MeasurementHandler.Instance.ResetMeasureRequest();
		}
	}

	public override void StopMeasure()
	{
	}

	public void StopMeasure(int ch)
	{
		raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, "--Requesting Resistance Measure Stop--");
		// Clears only this channel. The full teardown below runs only once neither channel is
		// still measuring.
		grabber[ch] = false;
		measuring[ch] = false;
		checked
		{
			if (!(measuring[0] || measuring[1]))
			{
				actHW.OnTypedReady -= MeasureReadyCallback;
				// Mirrors StartMeasure: the grabber handler was attached only for AutoSave or
				// sequence runs.
				if (resParams.AutoSave || isSequenceCommand)
				{
					grabber[ch] = false;
					grabber.retrievedHandler -= app.GrabberCallback;
				}
				measureStopped = true;
				ETOOption.ACTMainForm actConsoleDlg = app.actConsoleDlg;
				actConsoleDlg.CurrentMeasureParams = null;
				actConsoleDlg.RemoveGrabberCallback();
				MeasurementHandler.Instance.ResetMeasureRequest();
				isSequenceCommand = false;
				actHW.SetCallbackMode(0);
				// Only the stopping channel's flag, timer mode and event are changed. Channel 1's
				// event is set only for channel 1 exactly.
				if (ch == 0)
				{
					requestStopMeasureCh1 = true;
					timerModeCh1 = TIMER_MODE.SIGNALLED;
					signalTimeoutThreadEventCh1?.Set();
				}
				else
				{
					requestStopMeasureCh2 = true;
					timerModeCh2 = TIMER_MODE.SIGNALLED;
					if (ch == 1)
					{
						signalTimeoutThreadEventCh2?.Set();
					}
				}
				MeasureStatus = MeasureStatusType.Complete;
				actHW.SetMeasureMode(ch, 4);
			}
			// Runs whether or not the teardown ran. Parameters survive only while this channel's
			// excitation is persistent.
			if (!resParams.excitationPersistant[ch])
			{
				ResetMeasureParameters(ch);
			}
		}
	}

	public void RunMeasureRequest()
	{
		string text = null;
		checked
		{
			// With neither channel measuring, the handler is asked to stop any prior measure
			// first.
			if (!(measuring[0] || measuring[1]))
			{
				MeasurementHandler.Instance.RequestStopMeasure();
			}
			// Stays true unless a counted RM_MEASURE run starts. In that case MeasureReadyCallback
			// releases the holdoff when the count completes.
			bool releaseHoldoff = true;
			if (resMeasureCount == 0)
			{
				resMeasureCount = 1;
			}
			string.Format(CultureInfo.InvariantCulture, "Starting resistance measure {0:D}.", resMeasureCount);
			bool ok = true;
			resMeasureCount++;
			bool excitationPersistant = resParams.excitationPersistant[0] || resParams.excitationPersistant[1];
			int channel = 0;
			bool enterAfterPass = default(bool);
			do
			{
				// Without persistent excitation, each idle channel is reset. After the first
				// failed reset, the later ones are skipped and ok stays false, so no channel in
				// the switch below writes parameters or starts.
				if (!excitationPersistant && !measuring[channel])
				{
					text = string.Format(CultureInfo.InvariantCulture, "--Resetting  Ch. {0:D} Measure Parameters--", channel + 1);
					raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.NORMAL, text);
					if (ok)
					{
						ok = ResetMeasureParameters(channel);
					}
				}
				channel++;
			}
			while (channel < 2);
			bool enterSetupMode = true;
			bool holdParams = resParams.holdParams;
			int passes = 2;
			// Each pass gives the same value, so enterSetupMode ends false only when parameters are
			// held and excitation persists. In that case setup mode is not entered.
			do
			{
				if (holdParams)
				{
					if (!excitationPersistant)
					{
						enterAfterPass = enterSetupMode;
					}
					else
					{
						enterAfterPass = false;
					}
					enterSetupMode = enterAfterPass;
				}
				passes--;
			}
			while (passes > 0);
			if (enterSetupMode)
			{
				// Setup mode 1 wraps the per-channel writes. It is always left with
				// EnterSetupMode(0) after the loop.
				actHW.EnterSetupMode(1);
			}
			int ch = 0;
			do
			{
				// runMode 1 only applies excitation and, once it is set, marks it persistent. Mode 2
				// runs continuously. Mode 3 runs a counted measurement. Modes 4 and 5 stop and clear
				// persistence. Any other value leaves the channel alone. A measurement starts only
				// after its settings were written.
				bool continuousMeasure = resParams.runMode[ch] == ResistanceParams.RM_MEASURE_CONT;
				// Stored before the switch so MeasureReadyCallback knows that this channel never
				// stops on its count.
				resParams.set_ContinuousMeasure(ch, continuousMeasure);
				switch (resParams.runMode[ch])
				{
				case ResistanceParams.RM_START_EXCITATION:
					if (ok)
					{
						ok = SetMeasureParameters(ch);
						Thread.Sleep(200);
						if (ok)
						{
							ok = actHW.SetMeasureMode(ch, 0);
						}
						Thread.Sleep(500);
						if (ok)
						{
							ok = actHW.SetACTMeasurementMode(0);
						}
						// Called after the writes whether or not they succeeded, provided the
						// earlier resets succeeded.
						app.actConsoleDlg.StartSeqCheck();
					}
					if (!ok)
					{
						actHW.SetCallbackMode(0);
						raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameters successfully written, Excitation not set.");
						measureStopped = true;
						MeasurementHandler.Instance.ResetMeasureRequest();
					}
					// Excitation is marked persistent exactly when all of its writes succeeded.
					resParams.excitationPersistant[ch] = ok;
					break;
				case ResistanceParams.RM_MEASURE_CONT:
					if (ok)
					{
						ok = SetMeasureParameters(ch);
					}
					if (ok)
					{
						StartMeasure(ch);
						// Callback mode 1 is set only after StartMeasure has subscribed the ready
						// handler.
						actHW.SetCallbackMode(1);
					}
					else
					{
						actHW.SetCallbackMode(0);
						raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameters successfully written, aborting Resistance measurement.");
						measureStopped = true;
						MeasurementHandler.Instance.ResetMeasureRequest();
					}
					break;
				case ResistanceParams.RM_MEASURE:
					if (ok)
					{
						// A counted run reuses held, persistent excitation without rewriting
						// parameters.
						if (!resParams.holdParams || !excitationPersistant)
						{
							ok = SetMeasureParameters(ch);
						}
					}
					if (ok)
					{
						StartMeasure(ch);
						actHW.SetCallbackMode(1);
						releaseHoldoff = false;
					}
					else
					{
						actHW.SetCallbackMode(0);
						raise_LogMessageItem((uint)ETOErrorLogger.LoggingLevels.ERROR_MED, "Not all parameters successfully written, aborting Resistance measurement.");
						measureStopped = true;
						MeasurementHandler.Instance.ResetMeasureRequest();
					}
					break;
				case ResistanceParams.RM_WAIT_EXCITATION:
				case ResistanceParams.RM_STOP_EXCITATION:
					// Persistence is cleared first, so the StopMeasure call that follows also
					// resets this channel's parameters.
					resParams.excitationPersistant[ch] = false;
					app.actConsoleDlg.StopSeqCheck();
					StopMeasure(ch);
					break;
				}
				ch++;
			}
			while (ch < 2);
			actHW.EnterSetupMode(0);
			if (releaseHoldoff)
			{
				app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
			}
		}
	}

	public override int RunSeqCommand()
	{
		// A sequence run follows the same path as RunMeasure, with the flag that later governs
		// holdoff release.
		isSequenceCommand = true;
		return RunMeasure();
	}

	public override int RunMeasure()
	{
		// Configures the console dialog and queues the request, then returns 0 at once. The
		// measurement itself runs when the handler dequeues RunMeasureRequest.
		ACTApplication aCTApplication = ACTApplication.Instance();
		aCTApplication.actConsoleDlg.CurrentMeasurementType = MeasurementType.Resistance;
		aCTApplication.actConsoleDlg.CurrentMeasureParams = resParams;
		aCTApplication.actConsoleDlg.AddGrabberCallback();
		measureStopped = false;
		MeasurementHandler.Instance.RangeReadDelegate = ReadACTItems;
		MeasurementHandler.Instance.EnqueueMeasureRequest(RunMeasureRequest);
		return 0;
	}

	public override int AbortMeasure(int queryAbort)
	{
		raise_LogMessageItem((uint)LoggingSeverity.Debug, "Abort measure requested for resistance measure. requesting timeouts thread termination");
		// Both timer modes are made SIGNALLED before the events are set, so the woken timeout
		// callbacks see SIGNALLED and unregister their handles.
		timerModeCh1 = TIMER_MODE.SIGNALLED;
		timerModeCh2 = TIMER_MODE.SIGNALLED;
		signalTimeoutThreadEventCh1?.Set();
		Thread.Sleep(500);
		signalTimeoutThreadEventCh2?.Set();
		Thread.Sleep(500);
		raise_LogMessageItem((uint)LoggingSeverity.Debug, "removing grabber retrieve handler for resistance measure.");
		grabber.retrievedHandler -= app.GrabberCallback;
		raise_LogMessageItem((uint)LoggingSeverity.Debug, "Removing HW retrieve handler for resistance measure.");
		actHW.OnTypedReady -= MeasureReadyCallback;
		measureStopped = true;
		MeasurementHandler.Instance.ResetMeasureRequest();
		MeasureStatus = MeasureStatusType.Complete;
		actHW.SetCallbackMode(0);
		app.actConsoleDlg.AddGrabberCallback();
		checked
		{
			int ch = 0;
			// Every channel is stopped and put in measure mode 4. Its parameters are reset unless
			// its excitation is persistent.
			do
			{
				measuring[ch] = false;
				grabber[ch] = false;
				if (!resParams.excitationPersistant[ch])
				{
					ResetMeasureParameters(ch);
				}
				actHW.SetMeasureMode(ch, 4);
				ch++;
			}
			while (ch < 2);
			if (isSequenceCommand)
			{
				isSequenceCommand = false;
				raise_LogMessageItem((uint)LoggingSeverity.Debug, "Releasing holdoff for resistance measure.");
				app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
			}
			// Returns 1 after every abort.
			return 1;
		}
	}

	private void MeasureReadyCallback(uint channel)
	{
		checked
		{
			// Ready events for a channel that is not measuring are ignored entirely.
			if (measuring[(int)channel])
			{
				// The low bit picks the timer mode, but an event is set only for channel values of
				// exactly 0 or 1.
				uint channelIndex = channel & 1u;
				if (channelIndex == 0)
				{
					timerModeCh1 = TIMER_MODE.SIGNALLED;
				}
				else
				{
					timerModeCh2 = TIMER_MODE.SIGNALLED;
				}
				if (channel == 0)
				{
					signalTimeoutThreadEventCh1?.Set();
				}
				else if (channel == 1)
				{
					signalTimeoutThreadEventCh2?.Set();
				}
				if (measuring[(int)channel])
				{
					// Example: with MeasureCount 3 on a counted run, the third callback makes
					// measureNumber 3, and 3 >= 3 ends the channel below.
					measureNumber[(int)channel]++;
				}
				bool excitationPersistant = resParams.excitationPersistant[0] || resParams.excitationPersistant[1];
				// bothStopRequested means both channels have asked to stop. sequenceStopped means a
				// sequence command while the macro state is 0. Either one takes the teardown branch.
				bool bothStopRequested = requestStopMeasureCh1 && requestStopMeasureCh2;
				// A sequence run seen while the macro state is 0 takes the teardown branch even
				// when no stop was requested.
				int macroState = app.pMultiVu.GetMacroState();
				bool sequenceStopped = isSequenceCommand && macroState == 0;
				if (!bothStopRequested && !sequenceStopped)
				{
					if (measuring[(int)channel])
					{
						ResistanceParams resistanceParams = resParams;
						// Counted stop condition: the channel is not continuous, its runMode is
						// not RM_NOT_RUNNING, and the reading count has reached MeasureCount.
						if (!resParams.get_ContinuousMeasure((int)channel) && resistanceParams.runMode[(int)channel] != ResistanceParams.RM_NOT_RUNNING && measureNumber[(int)channel] >= resistanceParams.get_MeasureCount((int)channel))
						{
							measuring[(int)channel] = false;
							grabber[(int)channel] = false;
							// Gives 1 for channel 0 and 0 for channel 1. Under checked, a channel
							// above 1 would throw.
							uint otherChannel = 1 - channel;
							if (!measuring[(int)otherChannel])
							{
								// The last active channel finished, so the measurement is torn
								// down and a sequence holdoff is released.
								actHW.SetCallbackMode(0);
								raise_LogMessageItem((uint)LoggingSeverity.Debug, "Releasing grabber callback.");
								grabber.retrievedHandler -= app.GrabberCallback;
								measureStopped = true;
								actHW.OnTypedReady -= MeasureReadyCallback;
								MeasurementHandler.Instance.ResetMeasureRequest();
								MeasureStatus = MeasureStatusType.Complete;
								app.actConsoleDlg.AddGrabberCallback();
								if (isSequenceCommand)
								{
									isSequenceCommand = false;
									raise_LogMessageItem((uint)LoggingSeverity.Debug, "Releasing holdoff.");
									app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
								}
							}
							else if ((resParams.get_ContinuousMeasure((int)otherChannel) || resParams.runMode[(int)otherChannel] == ResistanceParams.RM_NOT_RUNNING) && isSequenceCommand)
							{
								isSequenceCommand = false;
								raise_LogMessageItem((uint)LoggingSeverity.Debug, "Releasing holdoff.");
								app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
							}
						}
						else if (actHW.IsNonPDO())
						{
							StartTimeout(channel);
						}
					}
				}
				else
				{
					// Teardown of both channels. Timer modes are set to SIGNALLED before the
					// events are set, and a 200 ms pause follows before the channel flags are
					// cleared.
					actHW.SetCallbackMode(0);
					grabber.retrievedHandler -= app.GrabberCallback;
					actHW.OnTypedReady -= MeasureReadyCallback;
					measureStopped = true;
					MeasurementHandler.Instance.ResetMeasureRequest();
					MeasureStatus = MeasureStatusType.Complete;
					timerModeCh1 = TIMER_MODE.SIGNALLED;
					if (signalTimeoutThreadEventCh1 != null)
					{
						raise_LogMessageItem((uint)LoggingSeverity.Debug, "Requesting ch1 timeout thread termination.");
						signalTimeoutThreadEventCh1.Set();
					}
					timerModeCh2 = TIMER_MODE.SIGNALLED;
					if (signalTimeoutThreadEventCh2 != null)
					{
						raise_LogMessageItem((uint)LoggingSeverity.Debug, "Requesting ch2 timeout thread termination.");
						signalTimeoutThreadEventCh2.Set();
					}
					Thread.Sleep(200);
					int ch = 0;
					do
					{
						measuring[ch] = false;
						grabber[ch] = false;
						ch++;
					}
					while (ch < 2);
					// A stopped sequence resets parameters even when excitation is persistent.
					if (!excitationPersistant || sequenceStopped)
					{
						ResetMeasureParameters(0);
						ResetMeasureParameters(1);
					}
					app.actConsoleDlg.AddGrabberCallback();
					if (isSequenceCommand)
					{
						isSequenceCommand = false;
						raise_LogMessageItem((uint)LoggingSeverity.Debug, "Releasing holdoff.");
						app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
					}
				}
				// Runs after either branch. It marks this channel's stop once its count is
				// reached, even if its measuring flag was already cleared above.
				if (!resParams.get_ContinuousMeasure((int)channel) && measureNumber[(int)channel] >= resParams.get_MeasureCount((int)channel))
				{
					if (channelIndex == 0)
					{
						requestStopMeasureCh1 = true;
					}
					else
					{
						requestStopMeasureCh2 = true;
					}
				}
				// Once both channels have asked to stop, both are put in measure mode 4.
				// Parameters are reset only without persistent excitation.
				if (requestStopMeasureCh1 && requestStopMeasureCh2)
				{
					if (!excitationPersistant)
					{
						ResetMeasureParameters(0);
						ResetMeasureParameters(1);
					}
					actHW.SetMeasureMode(0, 4);
					actHW.SetMeasureMode(1, 4);
				}
			}
		}
	}

	/// <summary>
	/// Has the WaitOrTimerCallback shape. With timedOut true, no ready signal arrived in time: the
	/// handle is unregistered and this channel is flagged as stopped. The measurement is aborted
	/// only once both channels are flagged.
	/// </summary>
	private static void TimeoutProc(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
	{
		ResistanceMeasure resistanceMeasure = null;
		checked
		{
			if (timedOut)
			{
				string text = string.Format(CultureInfo.InvariantCulture, "Channel {0:D} timeout in resistance measure.", ((ResistanceTimeoutTaskInfo)state).channel);
				ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, text);
				((ResistanceTimeoutTaskInfo)state).handle?.Unregister(null);
				int channel = ((ResistanceTimeoutTaskInfo)state).channel;
				if (channel == 0)
				{
					requestStopMeasureCh1 = true;
				}
				else if (channel == 1)
				{
					requestStopMeasureCh2 = true;
				}
				if (requestStopMeasureCh1 && requestStopMeasureCh2)
				{
					// The Error status is set, and the other channel's measuring flag is cleared
					// so that StopMeasure sees both channels idle and runs its full teardown.
					ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING, "Measure PDO timeout, aborting measurement.");
					((ResistanceTimeoutTaskInfo)state).parent.MeasureStatus = MeasureStatusType.Error;
					((ResistanceTimeoutTaskInfo)state).parent.measuring[1 - ((ResistanceTimeoutTaskInfo)state).channel] = false;
					ResistanceMeasure parent = ((ResistanceTimeoutTaskInfo)state).parent;
					// Read before StopMeasure because the teardown clears isSequenceCommand.
					// Reading it afterwards would skip the holdoff release.
					bool isSequenceCommand = parent.isSequenceCommand;
					parent.StopMeasure(((ResistanceTimeoutTaskInfo)state).channel);
					if (isSequenceCommand)
					{
						((ResistanceTimeoutTaskInfo)state).parent.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
					}
				}
				else
				{
					ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, "Waiting on resistance timeout from other channel.");
				}
			}
			else
			{
				// timedOut false means the wait handle was signalled. The handle is unregistered
				// only when this channel's timer mode is SIGNALLED.
				string text2 = string.Format(CultureInfo.InvariantCulture, "Killing channel {0:D} resistance timeout thread.", ((ResistanceTimeoutTaskInfo)state).channel);
				ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, text2);
				resistanceMeasure = ((ResistanceTimeoutTaskInfo)state).parent;
				if (resistanceMeasure.timerModeCh1 == TIMER_MODE.SIGNALLED && ((ResistanceTimeoutTaskInfo)state).channel == 0)
				{
					((ResistanceTimeoutTaskInfo)state).handle?.Unregister(null);
				}
				else if (resistanceMeasure.timerModeCh2 == TIMER_MODE.SIGNALLED && ((ResistanceTimeoutTaskInfo)state).channel == 1)
				{
					((ResistanceTimeoutTaskInfo)state).handle?.Unregister(null);
				}
			}
		}
	}

	/// <summary>
	/// Polling variant. When the wait times out, it checks WaitDataReady with argument 60 and, if
	/// data is ready, fetches that channel's data and returns. If no data is ready, it follows the
	/// same stop logic as TimeoutProc.
	/// </summary>
	private static void PollingProcNonPDO(object state, [MarshalAs(UnmanagedType.U1)] bool timedOut)
	{
		if (timedOut)
		{
			string text = string.Format(CultureInfo.InvariantCulture, "PollingProcNonPDO() Checking channel {0:D} data...", ((ResistanceTimeoutTaskInfo)state).channel);
			ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, text);
			checked
			{
				if (((ResistanceTimeoutTaskInfo)state).parent.actHW.WaitDataReady((uint)((ResistanceTimeoutTaskInfo)state).channel, 60))
				{
					if (((ResistanceTimeoutTaskInfo)state).channel == 0)
					{
						((ResistanceTimeoutTaskInfo)state).parent.actHW.GetCh1Data();
					}
					if (((ResistanceTimeoutTaskInfo)state).channel == 1)
					{
						((ResistanceTimeoutTaskInfo)state).parent.actHW.GetCh2Data();
					}
					return;
				}
				string text2 = string.Format(CultureInfo.InvariantCulture, "Resistance Measure timeout channel {0:D}, aborting...", ((ResistanceTimeoutTaskInfo)state).channel);
				ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING, text2);
				int channel = ((ResistanceTimeoutTaskInfo)state).channel;
				if (channel == 0)
				{
					requestStopMeasureCh1 = true;
				}
				else if (channel == 1)
				{
					requestStopMeasureCh2 = true;
				}
				if (requestStopMeasureCh1 && requestStopMeasureCh2)
				{
					((ResistanceTimeoutTaskInfo)state).parent.MeasureStatus = MeasureStatusType.Error;
					((ResistanceTimeoutTaskInfo)state).parent.measuring[1 - ((ResistanceTimeoutTaskInfo)state).channel] = false;
					ResistanceMeasure parent = ((ResistanceTimeoutTaskInfo)state).parent;
					bool isSequenceCommand = parent.isSequenceCommand;
					parent.StopMeasure(((ResistanceTimeoutTaskInfo)state).channel);
					if (isSequenceCommand)
					{
						((ResistanceTimeoutTaskInfo)state).parent.app.pMultiVu.SetHoldoffState((int)ETOHoldoffState.Off);
					}
					text2 = string.Format(CultureInfo.InvariantCulture, "Resistance Measure timeout channel {0:D}, measurement aborted.", ((ResistanceTimeoutTaskInfo)state).channel);
					ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_WARNING, text2);
				}
				return;
			}
		}
		checked
		{
			string text3 = string.Format(CultureInfo.InvariantCulture, "Killing channel {0:D} resistance timeout thread.", ((ResistanceTimeoutTaskInfo)state).channel);
			ACTApplication.Instance().eventLogger.LogEvent((uint)ETOLogger.EventLogger.LOG_LEVEL.ETO_EVENT_INFO, text3);
			ResistanceMeasure resistanceMeasure = ((ResistanceTimeoutTaskInfo)state).parent;
			if (resistanceMeasure.timerModeCh1 == TIMER_MODE.SIGNALLED && ((ResistanceTimeoutTaskInfo)state).channel == 0)
			{
				((ResistanceTimeoutTaskInfo)state).handle?.Unregister(null);
			}
			else if (resistanceMeasure.timerModeCh2 == TIMER_MODE.SIGNALLED && ((ResistanceTimeoutTaskInfo)state).channel == 1)
			{
				((ResistanceTimeoutTaskInfo)state).handle?.Unregister(null);
			}
		}
	}

	public override void LoadParams(CommandParamsBase commandParams)
	{
		// The as-cast leaves resParams null for any other parameter type. It is assigned before
		// the base class loads the same parameters.
		resParams = commandParams as ResistanceParams;
		base.LoadParams(commandParams);
	}
}
