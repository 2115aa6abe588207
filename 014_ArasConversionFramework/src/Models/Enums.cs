/*
 * Declares the enums that name conversion task and rule events, handler and task statuses, and
 * item lock states.
 */
using System;
namespace Aras.ConversionFramework.Models
{
    /// <summary>
    /// Definition of all ConversionTask event types.
    /// </summary>
    internal enum ConversionTaskEventType { OnStartTaskProcessing, OnBeforeConvert, OnConvert, OnAfterConvert}

    internal enum ConversionRuleEventType { OnTaskCreating }

    internal enum ConversionTaskHandlerStatusType { NotStarted, InProgress, Succeeded, Failed }
 
    internal enum ConversionTaskStatusType { NotStarted, InProgress, Succeeded, Failed, Discarded }

    /// <summary>
    /// Marked as flags, so LockedByUser and LockedByOther can be combined bitwise; NotLocked is
    /// zero, meaning no bit is set.
    /// </summary>
    [Flags]
    internal enum LockStatus { NotLocked = 0, LockedByUser = 1, LockedByOther = 2 }
}
