namespace FOXEnum
{
	/// <summary>
	/// Colour of a trace line. The parts name the same colour in several ways; those names are
	/// one value here.
	/// </summary>
	public enum genmTraceLineColor
	{
		None = 0,
		Black = 1,
		RegularTrace = Black,
		modFOX_Black = Black,
		genTLC_BLACK = Black,
		genmTraceLineColor_Black = Black,
		mgenmTraceLineColorNormal = Black,
		enterexitcomplete = Black,
		Red = 2,
		Error = Red,
		modFOX_Error = Red,
		genTLC_RED = Red,
		genmTraceLineColor_Red = Red,
		mgenmTraceLineColorError = Red,
		tlcError = Red,
		Client_Normal_Errors = Red,
		Green = 3,
		LIGHTGRAY = 4,
		tlcQuestion = 5,
		Client_Elapseds = 6
	}

	/// <summary>
	/// Run state of the work item a bot (or the starter) holds for RPA Central. Names of one state
	/// in different parts are one value; the states a Select Case tells apart stay distinct.
	/// </summary>
	public enum genmRPACentralWorkItemRunState
	{
		Unknown = 0,
		NoInstallOrConnectDisabled = 1,
		ProcessingPreTask = 2,
		genRWS_NO_WORK = 3,
		Waiting = genRWS_NO_WORK,
		mgenmRPACentralWorkItemRunNothing = genRWS_NO_WORK,
		genRWS_PROCESSING = 4,
		Executing = genRWS_PROCESSING,
		Tasked = genRWS_PROCESSING,
		mgenmRPACentralWorkItemRunRunning = genRWS_PROCESSING,
		wirsBeingProcessed = genRWS_PROCESSING,
		genRWS_PAUSED = 5,
		Paused = genRWS_PAUSED,
		mgenmRPACentralWorkItemRunPaused = genRWS_PAUSED,
		genRWS_STOPPED_BY_USER = 6,
		Stopped = genRWS_STOPPED_BY_USER,
		mgenmRPACentralWorkItemRunAborted = genRWS_STOPPED_BY_USER,
		genRWS_ERRORED = 7,
		Error = genRWS_ERRORED,
		genRWS_FINISHED = 8,
		Completed = genRWS_FINISHED,
		genRWS_CLEANUP = 9,
		genRWS_EXCEPTION_PROCESSING = 10,
		genRWS_NOT_READY = 11,
		genRWS_NOT_RESPONDING = 12,
		PostTask = 13,
		mgenmRPACentralWorkItemRunCopyFoxProject = 14,
		mgenmRPACentralWorkItemRunSkipped = 15,
		Skipping = mgenmRPACentralWorkItemRunSkipped,
		wirsCompleteWithErrors = 16,
		LoadingOptions = 17
	}

	/// <summary>
	/// Commands a messenger carries out on its RPA Central connection, and the events it reports.
	/// Names of one command in different parts are one value.
	/// </summary>
	public enum genmRPAClientCommand
	{
		StartConnection = 1,
		Connect = StartConnection,
		Close = 2,
		CloseConnection = Close,
		Disconnect = Close,
		Stop = Close,
		StartConnectionWithTaggedState = 3,
		StartConnectionWithState = StartConnectionWithTaggedState,
		ConnectWithCustomStatus = StartConnectionWithTaggedState,
		mgenmRPAClientCommandPreparationAtTaskPre = StartConnectionWithTaggedState,
		ACTION_COMPLETE = 10,
		TASK_COMPLETE = 11,
		WORKITEM_START = 12,
		WORKITEM_COMPLETE = 13,
		JOB_INSTANCE_PRE_TASK_STARTED = 14,
		JOB_INSTANCE_PRE_TASK_COMPLETE = 15,
		JOB_INSTANCE_POST_TASK_STARTED = 16,
		JOB_INSTANCE_POST_TASK_COMPLETE = 17
	}

	public enum genmActionErrorType
	{
		aetInvalidValueInfo = 1,
		SetEnumeratorFailed = 2
	}

	public enum genmLanguage
	{
		genmLanguage_Default = 0
	}

	public enum genmLayoutWidth_Checkbox
	{
		Spring = 0
	}

	public enum genmLayoutWidth_Textbox
	{
		Spring = 0
	}

	public enum genmPropertyDataType
	{
		genmPropertyDataType_String = 0,
		genmPropertyDataType_Boolean = 1
	}

	public enum genmPropertyType
	{
		genmPropertyType_Standard = 0
	}

	public enum genmTextboxButtonTypes
	{
		genmTextboxButtonTypes_Focus = 0
	}
}
