namespace WindowsMobile
{
    /// <summary>
    /// The types that AppointmentItem's properties hold; each concrete appointment gives them meaning.
    /// </summary>
    public abstract class RecurrencePattern
    {
    }

    public enum olBusyStatus
    {
    }

    public enum MeetingStatus
    {
    }

    public enum olSensitivity
    {
    }
}
