/*
 * Plain classes holding the cloud lock service's zones, security accesses, time-limit titles and
 * their intervals, and persons; each type has only get/set properties, so a JSON serializer can
 * fill and write them by name.
 */
namespace DalleMex.iLoq.APIObjects
{
    // JSON shapes of the cloud service's objects that the controller reads and writes; the property
    // names are the JSON names.

    internal class ILoqZone
    {
        public string ZoneId { get; set; }
        public string Name { get; set; }
        public int Type { get; set; }
    }

    internal class ILoqSecurityAccess
    {
        public string SecurityAccessId { get; set; }
        public string ExtDescription { get; set; }
    }

    internal class ILoqTimeTitle
    {
        public string TimeLimitTitleId { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string RealEstateId { get; set; }
        public string ZoneId { get; set; }
        public int OptionMask { get; set; }
    }

    internal class ILoqTimeInterval
    {
        /// <summary>
        /// Has the same name as ILoqTimeTitle's id property, linking an interval to its title.
        /// </summary>
        public string TimeLimitTitleId { get; set; }
        public string TimeLimitDataId { get; set; }
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        public int WeekDayMask { get; set; }
    }

    internal class ILoqPerson
    {
        /// <summary>
        /// Kept apart from ExternalPersonId; both are plain strings with no checks here.
        /// </summary>
        public string Person_ID { get; set; }
        public string ExternalPersonId { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public bool ExternalCanEdit { get; set; }
        public string eMail { get; set; }
        public string CompanyName { get; set; }
        public string WorkTitle { get; set; }
        public string Address { get; set; }
        public string PersonCode { get; set; }
    }
}
