namespace Aras.ConversionFramework
{
    /// <summary>
    /// Class contains PLM item type names.
    /// </summary>
    internal static class Constants
    {
        #region Constants for Aras PLM item type names
        /// <summary>
        /// These strings are item type names on the server and must match the type names defined
        /// there exactly.
        /// </summary>
        internal const string ConversionTask = "ConversionTask";
        internal const string ConversionRule = "ConversionRule";
        internal const string ConverterType = "ConverterType";
        internal const string ConversionRuleFileType = "ConversionRuleFileType";
        internal const string ConversionRuleEventHandler = "ConversionRuleEventHandler";
        internal const string ConversionRuleEventTemplate = "ConversionRuleEventTemplate";
        internal const string ConversionTaskEventHandler = "ConversionTaskEventHandler";
        internal const string ConversionTaskDependency = "ConversionTaskDependency";
        internal const string ConversionTaskResult = "ConversionTaskResult";
        #endregion
    }

    /// <summary>
    /// Constants that defines ConversionTaskEvent types for property ConversionTaskEvent.Type.
    /// </summary>
    internal static class ConversionTaskEventTypeConstants
    {
        /// <summary>
        /// Type for OnStartTaskProcessing task event
        /// </summary>
        internal const string OnStartTaskProcessing = "OnStartTaskProcessing";
        
        /// <summary>
        /// Type for OnBeforeConvert task event
        /// </summary>
        internal const string OnBeforeConvert = "OnBeforeConvert";
        
        /// <summary>
        /// Type for OnConvert task event
        /// </summary>
        internal const string OnConvert = "OnConvert";
        
        /// <summary>
        /// Type for OnAfterConvert task event
        /// </summary>
        internal const string OnAfterConvert = "OnAfterConvert";
    }

    /// <summary>
    /// Constants that define ConversionTask handler statuses which the given handler passes
    /// </summary>
    internal static class ConversionTaskHandlerStatusConstants
    {
        /// <summary>
        /// Represents handlers with NotStarted status. That means that any of conversion task event handlers
        /// with ordering lower than the given one has failed. 
        /// </summary>
        internal const string NotStarted = "NotStarted";
        
        /// <summary>
        /// Represents handlers with InProgress status. That means that the given handler is the last executed handler.
        /// Convertase problem occurs when this status remains for a long time. It seems that event handler has failed.
        /// To prevent this it is required to findout why the given handler remains InProgress state and make steps to 
        /// allow the handler to finish its job.
        /// </summary>
        internal const string InProgress = "InProgress";
        
        /// <summary>
        /// Represents handlers that has already finished their job successfully.
        /// Success means that handler.lock_status = 0 and handler.Status != InProgress.
        /// </summary>
        internal const string Succeeded = "Succeeded";

        /// <summary>
        /// Represents event handler that has failed and task convertation can't be continued.
        /// </summary>
        internal const string Failed = "Failed";
    }

    /// <summary>
    /// Constants that define conversion task statuses
    /// </summary>
    internal static class ConversionTaskStatusConstants
    {
        /// <summary>
        /// Task has not been started yet.
        /// </summary>
        internal const string NotStarted = "NotStarted";
        
        /// <summary>
        /// Task will be set to this state when first event handler starts switch status to InProcess.
        /// </summary>
        internal const string InProgress = "InProgress";

        /// <summary>
        /// Task will be set to this state when last event handler will be successfully finished (instead of NotStarted).
        /// </summary>
        internal const string Succeeded = "Succeeded";

        /// <summary>
        /// Task will be set to this state when the first event hanlder lock of OnBeforeConvert handlers fails.
        /// </summary>
        internal const string Failed = "Failed";

        /// <summary>
        /// Task will be set to this state when user discards task.
        /// </summary>
        internal const string Discarded = "Discarded";
    }
}
