/*
 * Describes an appointment record purely as abstract members: every property is an abstract
 * get/set pair, and Save and Delete are abstract, so each concrete subclass decides how values are
 * stored, read and persisted. The base class holds no state of its own.
 */
using System;

namespace WindowsMobile
{
    public abstract class AppointmentItem
    {
        /// <summary>
        /// RecurrencePattern and IsRecurring are separate members, so nothing here keeps them
        /// consistent; subclasses must.
        /// </summary>
        public abstract RecurrencePattern RecurrencePattern
        {
            get;
            set;
        }
        public abstract bool AllDayEvent
        {
            get;
            set;
        }

        public abstract string Body
        {
            get;
            set;
        }

        public abstract olBusyStatus BusyStatus
        {
            get;
            set;
        }

        public abstract string Categories
        {
            get;
            set;
        }

        /// <summary>
        /// No unit is fixed here, and nothing ties Duration to StartDate or EndDate.
        /// </summary>
        public abstract long Duration
        {
            get;
            set;
        }

        /// <summary>
        /// Nullable, so callers must handle an appointment with no end date.
        /// </summary>
        public abstract DateTime? EndDate
        {
            get;
            set;
        }

        public abstract bool IsRecurring
        {
            get;
            set;
        }

        public abstract long ItemID
        {
            get;
            set;
        }

        public abstract string Location
        {
            get;
            set;
        }

        public abstract MeetingStatus MeetingStatus
        {
            get;
            set;
        }


        public abstract int ReminderOptions
        {
            get;
            set;
        }

        public abstract int ReminderMinutesBeforeStart
        {
            get;
            set;
        }

        public abstract bool ReminderSet
        {
            get;
            set;
        }

        public abstract string ReminderSoundFile
        {
            get;
            set;
        }

        public abstract olSensitivity Sensitivity
        {
            get;
            set;
        }

        /// <summary>
        /// Nullable, so callers must handle an appointment with no start date.
        /// </summary>
        public abstract DateTime? StartDate
        {
            get;
            set;
        }

        public abstract string Subject
        {
            get;
            set;
        }

        public abstract string Recipients
        {
            get;
            set;
        }
        /// <summary>
        /// The overriding class decides what the returned bool means.
        /// </summary>
        public abstract bool Save();
        public abstract bool Delete();
    }
}
