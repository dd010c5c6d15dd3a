// Message contracts of the door service router interface (svcutil shape). Only the called operations carry their
// parameters and return; the others are declared so the service contract compiles.
namespace DalleMex.AssaAbloyAccessControlInterface8
{
    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayExceptionGroup", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayExceptionGroup
    {
        /// <summary>
        /// Body members go inside the modifyDayExceptionGroup wrapper in ascending Order, so this
        /// group element always comes before requestId; renumbering the Order values reorders the
        /// elements on the wire.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayExceptionGroup", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayExceptionGroup @dayExceptionGroup;
        /// <summary>
        /// The requestId is carried exactly as the caller supplies it; neither this message nor the
        /// client creates, checks or defaults one.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// The empty constructor lets an instance start with both fields null and be filled in
        /// afterwards, which is how a message is built when XML is read back into it.
        /// </summary>
        public @modifyDayExceptionGroup() { }

        /// <summary>
        /// The client's modifyDayExceptionGroup calls this constructor. It stores both references
        /// as given, so a change to the same group object before the call is sent shows up in the
        /// request.
        /// </summary>
        public @modifyDayExceptionGroup(DayExceptionGroup @dayExceptionGroup, DsrUUID @requestId)
        {
            // The this qualifier is required because each parameter has the same name as the field
            // it fills and would otherwise hide it.
            this.@dayExceptionGroup = @dayExceptionGroup;
            // The order of these assignments has no effect on the message; only the Order values
            // decide element order.
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayExceptionGroupResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayExceptionGroupResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findSchedules", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findSchedules
    {
        /// <summary>
        /// The XmlElement attribute on an array writes each entry as its own id element directly
        /// inside the wrapper, with no enclosing list element, so a zero-length array writes no id
        /// elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        /// <summary>
        /// Leaves id null. Nothing on the request side turns a null id list into an empty one.
        /// </summary>
        public @findSchedules() { }

        /// <summary>
        /// The client's findSchedules passes its id array here. The array is kept by reference and
        /// not copied, so later edits to it before sending change the request.
        /// </summary>
        public @findSchedules(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findSchedulesResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findSchedulesResponse
    {
        /// <summary>
        /// Results arrive in elements named return. Because return is a C# keyword the field needs
        /// the @ prefix, while the XmlElement attribute keeps the plain wire name. The field can be
        /// left null, and the client's findSchedules replaces null with an empty array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Schedule[] @return;

        public @findSchedulesResponse() { }

        public @findSchedulesResponse(Schedule[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeSchedule
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayPeriodFromSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayPeriodFromSchedule
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayPeriodFromScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayPeriodFromScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPointMode", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPointMode
    {
        /// <summary>
        /// The mode to delete is named only by its id string; nothing here checks that id for null
        /// or empty before the client sends it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointModeId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointModeId;
        /// <summary>
        /// Order 1 puts requestId after the id, the same two-member layout used by
        /// removeAuthorization, removeDayException, removeDayPeriod, removeUserCascading and
        /// reloadAccessPointProvisioningData.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// Empty form used when the message is read from XML; both fields stay null until set.
        /// </summary>
        public @removeAccessPointMode() { }

        /// <summary>
        /// Built by the client's removeAccessPointMode, whose response contract has no body
        /// members, so that call returns nothing.
        /// </summary>
        public @removeAccessPointMode(string @accessPointModeId, DsrUUID @requestId)
        {
            this.@accessPointModeId = @accessPointModeId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPointModeResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPointModeResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="pulseOpen", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @pulseOpen
    {
        /// <summary>
        /// Unlike the add, modify and remove requests, pulseOpen sends no requestId; the body is
        /// just the access point id followed by the duration.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;
        /// <summary>
        /// An int is a value type, so duration is always written, 0 included. Its unit and allowed
        /// range belong to the service, and nothing here checks them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("duration", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int @duration;

        /// <summary>
        /// In this form duration starts at 0 and accessPointId at null.
        /// </summary>
        public @pulseOpen() { }

        /// <summary>
        /// The client's pulseOpen builds this from its two arguments without changing them.
        /// </summary>
        public @pulseOpen(string @accessPointId, int @duration)
        {
            this.@accessPointId = @accessPointId;
            this.@duration = @duration;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="pulseOpenResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @pulseOpenResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayPeriod", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayPeriod
    {
        /// <summary>
        /// A whole day-period object is sent here, not only its id. addDayPeriod carries the same
        /// two members with the same Order values, so the two requests differ only in the wrapper
        /// element name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayPeriod", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayPeriod @dayPeriod;
        /// <summary>
        /// requestId follows the day period at Order 1, as in every add and modify request in this
        /// file.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// Empty form: dayPeriod and requestId start null.
        /// </summary>
        public @modifyDayPeriod() { }

        /// <summary>
        /// The client's modifyDayPeriod uses this and ignores the reply, whose contract is empty.
        /// </summary>
        public @modifyDayPeriod(DayPeriod @dayPeriod, DsrUUID @requestId)
        {
            this.@dayPeriod = @dayPeriod;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayPeriodResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayPeriodResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setDateTime", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setDateTime
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setDateTimeResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setDateTimeResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findAuthorizations", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findAuthorizations
    {
        /// <summary>
        /// Same request shape as the other find calls: a flat run of id elements, no wrapper list
        /// and no requestId.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        /// <summary>
        /// id starts null in this form.
        /// </summary>
        public @findAuthorizations() { }

        /// <summary>
        /// Stores the caller's array reference as given.
        /// </summary>
        public @findAuthorizations(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findAuthorizationsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findAuthorizationsResponse
    {
        /// <summary>
        /// Authorizations return as repeated return elements; a reply with none can leave this
        /// null, which the client's findAuthorizations turns into an empty array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Authorization[] @return;

        public @findAuthorizationsResponse() { }

        /// <summary>
        /// Fills the single result field from the argument.
        /// </summary>
        public @findAuthorizationsResponse(Authorization[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPointsFromAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPointsFromAuthorization
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPointsFromAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPointsFromAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAuthorization
    {
        /// <summary>
        /// The authorization to delete is named by its id string. removeUsersFromAuthorization, by
        /// contrast, keeps the authorization and removes only the listed users from it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("authorizationId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @authorizationId;
        /// <summary>
        /// requestId comes second, at Order 1, after the id.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// Both strings and the request id start null here.
        /// </summary>
        public @removeAuthorization() { }

        /// <summary>
        /// The client's removeAuthorization builds this with its two arguments unchanged.
        /// </summary>
        public @removeAuthorization(string @authorizationId, DsrUUID @requestId)
        {
            this.@authorizationId = @authorizationId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAuthorization
    {
        /// <summary>
        /// The full authorization object is sent. modifyAuthorization has exactly the same members,
        /// element names and Order values and differs only in the wrapper name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("authorization", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Authorization @authorization;
        /// <summary>
        /// requestId at Order 1, after the authorization element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// Empty form with both fields null.
        /// </summary>
        public @addAuthorization() { }

        /// <summary>
        /// Called by the client's addAuthorization; the reply contract has no members, so the
        /// client method is void.
        /// </summary>
        public @addAuthorization(Authorization @authorization, DsrUUID @requestId)
        {
            this.@authorization = @authorization;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionToDayExceptionGroup", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionToDayExceptionGroup
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionToDayExceptionGroupResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionToDayExceptionGroupResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getLogsByDate", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getLogsByDate
    {
        /// <summary>
        /// Three ordered body members, with no requestId: the access point id at Order 0, then
        /// from, then to.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;
        /// <summary>
        /// A DateTime is written as xs:dateTime text whose zone part follows its Kind: Utc gets a
        /// Z, Local gets the machine's offset and Unspecified gets no zone. The Kind the caller
        /// passes therefore shapes how the service reads the range.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("from", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public System.DateTime @from;
        /// <summary>
        /// Nothing here checks that to lies after from; a reversed or equal pair is sent as given.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("to", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public System.DateTime @to;

        /// <summary>
        /// Both DateTime fields start at DateTime.MinValue, the default of the struct, and
        /// accessPointId starts null.
        /// </summary>
        public @getLogsByDate() { }

        /// <summary>
        /// The client's getLogsByDate forwards its three arguments into this constructor in the
        /// same order.
        /// </summary>
        public @getLogsByDate(string @accessPointId, System.DateTime @from, System.DateTime @to)
        {
            // Each field is set from the same-named parameter; @from is a legal field name whether
            // or not the @ is needed.
            this.@accessPointId = @accessPointId;
            this.@from = @from;
            this.@to = @to;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getLogsByDateResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getLogsByDateResponse
    {
        /// <summary>
        /// Log entries come back as repeated return elements. If the field stays null, the client's
        /// getLogsByDate hands back an empty array instead.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public LogEntry[] @return;

        /// <summary>
        /// Reading a reply begins from this empty instance.
        /// </summary>
        public @getLogsByDateResponse() { }

        /// <summary>
        /// Sets the single result field from the argument.
        /// </summary>
        public @getLogsByDateResponse(LogEntry[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getNewLogs", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getNewLogs
    {
        /// <summary>
        /// Only the access point id is sent: no time range, unlike getLogsByDate, and no requestId.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        /// <summary>
        /// accessPointId starts null in this form.
        /// </summary>
        public @getNewLogs() { }

        /// <summary>
        /// The client's getNewLogs passes its single argument here unchanged.
        /// </summary>
        public @getNewLogs(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getNewLogsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getNewLogsResponse
    {
        /// <summary>
        /// Same result shape as getLogsByDateResponse: repeated return elements, possibly null,
        /// replaced by an empty array in the client.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public LogEntry[] @return;

        /// <summary>
        /// Empty form used for reading the reply.
        /// </summary>
        public @getNewLogsResponse() { }

        public @getNewLogsResponse(LogEntry[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyAccessPointMode", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyAccessPointMode
    {
        /// <summary>
        /// The whole mode object is sent. addAccessPointMode carries the same members in the same
        /// order, while removeAccessPointMode needs only the mode's id.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointMode", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public AccessPointMode @accessPointMode;
        /// <summary>
        /// requestId at Order 1, after the mode.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// Both fields null until set.
        /// </summary>
        public @modifyAccessPointMode() { }

        /// <summary>
        /// Built by the client's modifyAccessPointMode from its two arguments.
        /// </summary>
        public @modifyAccessPointMode(AccessPointMode @accessPointMode, DsrUUID @requestId)
        {
            this.@accessPointMode = @accessPointMode;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyAccessPointModeResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyAccessPointModeResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayExceptionGroups", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayExceptionGroups
    {
        /// <summary>
        /// Flat run of id elements, one per array entry; a zero-length array sends none.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        public @findDayExceptionGroups() { }

        /// <summary>
        /// The caller's array is kept by reference.
        /// </summary>
        public @findDayExceptionGroups(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayExceptionGroupsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayExceptionGroupsResponse
    {
        /// <summary>
        /// Groups come back as return elements; a null field becomes an empty array in the client's
        /// findDayExceptionGroups.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayExceptionGroup[] @return;

        public @findDayExceptionGroupsResponse() { }

        /// <summary>
        /// Sets the result field straight from the argument.
        /// </summary>
        public @findDayExceptionGroupsResponse(DayExceptionGroup[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayException", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayException
    {
        /// <summary>
        /// The day exception to delete is named by id only; there is no check for a null or empty
        /// id.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayExceptionId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @dayExceptionId;
        /// <summary>
        /// requestId follows at Order 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @removeDayException() { }

        /// <summary>
        /// Used by the client's removeDayException with its arguments unchanged.
        /// </summary>
        public @removeDayException(string @dayExceptionId, DsrUUID @requestId)
        {
            this.@dayExceptionId = @dayExceptionId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayPeriods", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayPeriods
    {
        /// <summary>
        /// Same flat id list as the other find requests.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        public @findDayPeriods() { }

        /// <summary>
        /// Stores the id array reference.
        /// </summary>
        public @findDayPeriods(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayPeriodsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayPeriodsResponse
    {
        /// <summary>
        /// Day periods return as return elements; the client's findDayPeriods substitutes an empty
        /// array for null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayPeriod[] @return;

        public @findDayPeriodsResponse() { }

        /// <summary>
        /// Fills the result field from the argument.
        /// </summary>
        public @findDayPeriodsResponse(DayPeriod[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findAccessPointModes", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findAccessPointModes
    {
        /// <summary>
        /// Flat id list again; no requestId on any find request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        public @findAccessPointModes() { }

        /// <summary>
        /// The array is stored, not copied.
        /// </summary>
        public @findAccessPointModes(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findAccessPointModesResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findAccessPointModesResponse
    {
        /// <summary>
        /// Modes come back as return elements; null becomes an empty array in the client's
        /// findAccessPointModes.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public AccessPointMode[] @return;

        public @findAccessPointModesResponse() { }

        /// <summary>
        /// Sets the result field from the argument.
        /// </summary>
        public @findAccessPointModesResponse(AccessPointMode[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="deleteAllOrphanEntities", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @deleteAllOrphanEntities
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="deleteAllOrphanEntitiesResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @deleteAllOrphanEntitiesResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setAuthorizationTypeForAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setAuthorizationTypeForAuthorization
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setAuthorizationTypeForAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setAuthorizationTypeForAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setNewScheduleInAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setNewScheduleInAuthorization
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="setNewScheduleInAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @setNewScheduleInAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getEntityIdCountForAccessPoint", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getEntityIdCountForAccessPoint
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getEntityIdCountForAccessPointResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getEntityIdCountForAccessPointResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findUsers", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findUsers
    {
        /// <summary>
        /// One id element per array entry, with no enclosing element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        public @findUsers() { }

        /// <summary>
        /// Keeps the caller's array reference.
        /// </summary>
        public @findUsers(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findUsersResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findUsersResponse
    {
        /// <summary>
        /// Users return as repeated return elements, and the client's findUsers turns a null field
        /// into an empty array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public User[] @return;

        public @findUsersResponse() { }

        /// <summary>
        /// Fills the single result field.
        /// </summary>
        public @findUsersResponse(User[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="deviceSpecificCommand", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @deviceSpecificCommand
    {
        /// <summary>
        /// accessPointId comes first at Order 0, then the command object; this request carries no
        /// requestId.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;
        /// <summary>
        /// The field is named deviceSpecificCommand1 because C# forbids a member with the same name
        /// as its enclosing class. The XmlElement attribute still gives it the wire name
        /// deviceSpecificCommand, so renaming the field leaves the message unchanged as long as
        /// that attribute stays.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("deviceSpecificCommand", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DeviceSpecificCommandType @deviceSpecificCommand1;

        /// <summary>
        /// Both fields start null.
        /// </summary>
        public @deviceSpecificCommand() { }

        /// <summary>
        /// A constructor parameter may share the class name, so the parameter keeps the plain name
        /// while the field it fills carries the 1 suffix.
        /// </summary>
        public @deviceSpecificCommand(string @accessPointId, DeviceSpecificCommandType @deviceSpecificCommand)
        {
            this.@accessPointId = @accessPointId;
            // This assignment is where the parameter and field names part ways; keep the two
            // matched if either is renamed.
            this.@deviceSpecificCommand1 = @deviceSpecificCommand;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="deviceSpecificCommandResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @deviceSpecificCommandResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="reloadAccessPointProvisioningData", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @reloadAccessPointProvisioningData
    {
        /// <summary>
        /// The provisioning data is named by the access point's id alone.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;
        /// <summary>
        /// requestId at Order 1, after the access point id.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @reloadAccessPointProvisioningData() { }

        /// <summary>
        /// The client's reloadAccessPointProvisioningData builds this from its two arguments and
        /// returns nothing.
        /// </summary>
        public @reloadAccessPointProvisioningData(string @accessPointId, DsrUUID @requestId)
        {
            this.@accessPointId = @accessPointId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="reloadAccessPointProvisioningDataResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @reloadAccessPointProvisioningDataResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUsersFromAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUsersFromAuthorization
    {
        /// <summary>
        /// userId is an array and is written as one userId element per entry, followed by the
        /// single authorizationId and then requestId, per Order 0, 1 and 2.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("userId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @userId;
        /// <summary>
        /// A single string, unlike the user list before it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("authorizationId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @authorizationId;
        /// <summary>
        /// Order 2 puts requestId last, after both the users and the authorization.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        /// <summary>
        /// All three fields start null.
        /// </summary>
        public @removeUsersFromAuthorization() { }

        /// <summary>
        /// addUsersToAuthorization has the same three members in the same order, so only the
        /// wrapper name separates removing users from adding them.
        /// </summary>
        public @removeUsersFromAuthorization(string[] @userId, string @authorizationId, DsrUUID @requestId)
        {
            // The user array is stored by reference, not copied.
            this.@userId = @userId;
            this.@authorizationId = @authorizationId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUsersFromAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUsersFromAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayPeriod", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayPeriod
    {
        /// <summary>
        /// The day period to delete is named only by its id string.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayPeriodId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @dayPeriodId;
        /// <summary>
        /// requestId follows at Order 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @removeDayPeriod() { }

        /// <summary>
        /// Called by the client's removeDayPeriod with its arguments unchanged.
        /// </summary>
        public @removeDayPeriod(string @dayPeriodId, DsrUUID @requestId)
        {
            this.@dayPeriodId = @dayPeriodId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayPeriodResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayPeriodResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="unlock", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @unlock
    {
        /// <summary>
        /// Only the access point id is sent: no requestId and, unlike pulseOpen, no duration.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        public @unlock() { }

        /// <summary>
        /// The client's unlock passes its single argument here.
        /// </summary>
        public @unlock(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="unlockResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @unlockResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionGroupFromSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionGroupFromSchedule
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionGroupFromScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionGroupFromScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDateTime", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDateTime
    {
        /// <summary>
        /// Asks for the time of one access point, named by id; nothing else is sent.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        public @getDateTime() { }

        /// <summary>
        /// Built by the client's getDateTime from its one argument.
        /// </summary>
        public @getDateTime(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDateTimeResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDateTimeResponse
    {
        /// <summary>
        /// DateTime is a struct, so this field can never be null and the client returns it without
        /// any fallback. Its Kind follows the zone text in the reply: Z gives Utc, an offset gives
        /// Local, no zone gives Unspecified.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public System.DateTime @return;

        /// <summary>
        /// The field starts at DateTime.MinValue in this form.
        /// </summary>
        public @getDateTimeResponse() { }

        public @getDateTimeResponse(System.DateTime @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findEntityIdsForAccessPoint", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findEntityIdsForAccessPoint
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findEntityIdsForAccessPointResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findEntityIdsForAccessPointResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAuthorizationIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAuthorizationIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAuthorizationIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAuthorizationIdsResponse
    {
        /// <summary>
        /// The ids come back as plain strings, one return element each; the matching request class
        /// getAuthorizationIds has no members at all.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getAuthorizationIdsResponse() { }

        /// <summary>
        /// Sets the id array from the argument.
        /// </summary>
        public @getAuthorizationIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayPeriodToSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayPeriodToSchedule
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayPeriodToScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayPeriodToScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addUsersToAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addUsersToAuthorization
    {
        /// <summary>
        /// One userId element per entry, then authorizationId, then requestId, matching
        /// removeUsersFromAuthorization.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("userId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @userId;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("authorizationId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @authorizationId;
        /// <summary>
        /// requestId last, at Order 2.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addUsersToAuthorization() { }

        /// <summary>
        /// The client's addUsersToAuthorization passes all three arguments straight through.
        /// </summary>
        public @addUsersToAuthorization(string[] @userId, string @authorizationId, DsrUUID @requestId)
        {
            this.@userId = @userId;
            this.@authorizationId = @authorizationId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addUsersToAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addUsersToAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAccessPointMode", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAccessPointMode
    {
        /// <summary>
        /// The whole mode object, sent in the same layout as modifyAccessPointMode.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointMode", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public AccessPointMode @accessPointMode;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addAccessPointMode() { }

        /// <summary>
        /// Built by the client's addAccessPointMode.
        /// </summary>
        public @addAccessPointMode(AccessPointMode @accessPointMode, DsrUUID @requestId)
        {
            this.@accessPointMode = @accessPointMode;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAccessPointModeResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAccessPointModeResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayPeriod", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayPeriod
    {
        /// <summary>
        /// Same members and Order values as modifyDayPeriod; only the wrapper name differs.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayPeriod", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayPeriod @dayPeriod;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addDayPeriod() { }

        /// <summary>
        /// Used by the client's addDayPeriod with its arguments unchanged.
        /// </summary>
        public @addDayPeriod(DayPeriod @dayPeriod, DsrUUID @requestId)
        {
            this.@dayPeriod = @dayPeriod;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayPeriodResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayPeriodResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayExceptionIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayExceptionIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayExceptionIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayExceptionIdsResponse
    {
        /// <summary>
        /// Day exception ids as plain strings; the request message that asks for them carries no
        /// members.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getDayExceptionIdsResponse() { }

        public @getDayExceptionIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionGroup", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionGroup
    {
        /// <summary>
        /// Same members and Order values as modifyDayExceptionGroup, under a different wrapper
        /// name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayExceptionGroup", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayExceptionGroup @dayExceptionGroup;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addDayExceptionGroup() { }

        /// <summary>
        /// Built by the client's addDayExceptionGroup.
        /// </summary>
        public @addDayExceptionGroup(DayExceptionGroup @dayExceptionGroup, DsrUUID @requestId)
        {
            this.@dayExceptionGroup = @dayExceptionGroup;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionGroupResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionGroupResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getUserIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getUserIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getUserIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getUserIdsResponse
    {
        /// <summary>
        /// User ids as repeated return strings; a null field becomes an empty array in the client's
        /// getUserIds.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getUserIdsResponse() { }

        public @getUserIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayException", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayException
    {
        /// <summary>
        /// The full day exception object is sent; addDayException has the same layout.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayException", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayException @dayException;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @modifyDayException() { }

        /// <summary>
        /// The client's modifyDayException passes both arguments through.
        /// </summary>
        public @modifyDayException(DayException @dayException, DsrUUID @requestId)
        {
            this.@dayException = @dayException;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyDayExceptionResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyDayExceptionResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="reset", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @reset
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="resetResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @resetResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getScheduleIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getScheduleIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getScheduleIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getScheduleIdsResponse
    {
        /// <summary>
        /// Schedule ids as return strings; the client's getScheduleIds substitutes an empty array
        /// for null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getScheduleIdsResponse() { }

        public @getScheduleIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAllAuthorizationsFromAccessPoint", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAllAuthorizationsFromAccessPoint
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAllAuthorizationsFromAccessPointResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAllAuthorizationsFromAccessPointResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionFromDayExceptionGroup", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionFromDayExceptionGroup
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionFromDayExceptionGroupResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionFromDayExceptionGroupResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAccessPointModeIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAccessPointModeIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAccessPointModeIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAccessPointModeIdsResponse
    {
        /// <summary>
        /// Access point mode ids as return strings, with the same null fallback in the client.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getAccessPointModeIdsResponse() { }

        public @getAccessPointModeIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAccessPointsToAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAccessPointsToAuthorization
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addAccessPointsToAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addAccessPointsToAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifySchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifySchedule
    {
        /// <summary>
        /// The full schedule object; addSchedule carries the same two members in the same order.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("schedule", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Schedule @schedule;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @modifySchedule() { }

        /// <summary>
        /// Built by the client's modifySchedule.
        /// </summary>
        public @modifySchedule(Schedule @schedule, DsrUUID @requestId)
        {
            this.@schedule = @schedule;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUserCascading", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUserCascading
    {
        /// <summary>
        /// userId is a single string here, unlike the userId arrays of the authorization user
        /// lists.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("userId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @userId;
        /// <summary>
        /// requestId follows at Order 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @removeUserCascading() { }

        /// <summary>
        /// The client's removeUserCascading passes both arguments through.
        /// </summary>
        public @removeUserCascading(string @userId, DsrUUID @requestId)
        {
            this.@userId = @userId;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUserCascadingResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUserCascadingResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addUser", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addUser
    {
        /// <summary>
        /// The full user object; modifyUser has the same members and Order values.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("user", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public User @user;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addUser() { }

        /// <summary>
        /// Built by the client's addUser.
        /// </summary>
        public @addUser(User @user, DsrUUID @requestId)
        {
            this.@user = @user;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addUserResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addUserResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionGroupToSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionGroupToSchedule
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionGroupToScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionGroupToScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="clearAll", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @clearAll
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="clearAllResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @clearAllResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addSchedule", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addSchedule
    {
        /// <summary>
        /// Same layout as modifySchedule, under the addSchedule wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("schedule", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Schedule @schedule;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addSchedule() { }

        /// <summary>
        /// Used by the client's addSchedule with its arguments unchanged.
        /// </summary>
        public @addSchedule(Schedule @schedule, DsrUUID @requestId)
        {
            this.@schedule = @schedule;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addScheduleResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addScheduleResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayExceptionGroupIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayExceptionGroupIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayExceptionGroupIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayExceptionGroupIdsResponse
    {
        /// <summary>
        /// Day exception group ids as return strings; null becomes an empty array in the client.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getDayExceptionGroupIdsResponse() { }

        public @getDayExceptionGroupIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionGroup", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionGroup
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeDayExceptionGroupResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeDayExceptionGroupResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyUser", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyUser
    {
        /// <summary>
        /// Same members as addUser; only the wrapper element name tells the two apart.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("user", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public User @user;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @modifyUser() { }

        /// <summary>
        /// Built by the client's modifyUser.
        /// </summary>
        public @modifyUser(User @user, DsrUUID @requestId)
        {
            this.@user = @user;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyUserResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyUserResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayException", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayException
    {
        /// <summary>
        /// Same layout as modifyDayException, under the addDayException wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("dayException", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayException @dayException;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @addDayException() { }

        /// <summary>
        /// The client's addDayException passes both arguments through.
        /// </summary>
        public @addDayException(DayException @dayException, DsrUUID @requestId)
        {
            this.@dayException = @dayException;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addDayExceptionResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addDayExceptionResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUser", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUser
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeUserResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeUserResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="uploadBulkProvisioningDataFile", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @uploadBulkProvisioningDataFile
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="uploadBulkProvisioningDataFileResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @uploadBulkProvisioningDataFileResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyAuthorization", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyAuthorization
    {
        /// <summary>
        /// Same members as addAuthorization; only the wrapper name differs.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("authorization", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public Authorization @authorization;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("requestId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DsrUUID @requestId;

        public @modifyAuthorization() { }

        /// <summary>
        /// Built by the client's modifyAuthorization.
        /// </summary>
        public @modifyAuthorization(Authorization @authorization, DsrUUID @requestId)
        {
            this.@authorization = @authorization;
            this.@requestId = @requestId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="modifyAuthorizationResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @modifyAuthorizationResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayExceptions", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayExceptions
    {
        /// <summary>
        /// Flat run of id elements, one per array entry.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("id", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @id;

        public @findDayExceptions() { }

        public @findDayExceptions(string[] @id)
        {
            this.@id = @id;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="findDayExceptionsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @findDayExceptionsResponse
    {
        /// <summary>
        /// Day exceptions return as return elements; the client's findDayExceptions turns null into
        /// an empty array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DayException[] @return;

        public @findDayExceptionsResponse() { }

        public @findDayExceptionsResponse(DayException[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="lock", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @lock
    {
        /// <summary>
        /// Only the access point id is sent, as with unlock; no requestId.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        public @lock() { }

        /// <summary>
        /// The client's lock passes its single argument here.
        /// </summary>
        public @lock(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="lockResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @lockResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addOrUpdateCardholder", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addOrUpdateCardholder
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="addOrUpdateCardholderResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @addOrUpdateCardholderResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayPeriodIds", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayPeriodIds
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getDayPeriodIdsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getDayPeriodIdsResponse
    {
        /// <summary>
        /// Day period ids as return strings, with the client's empty-array fallback for null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] @return;

        public @getDayPeriodIdsResponse() { }

        public @getDayPeriodIdsResponse(string[] @return)
        {
            this.@return = @return;
        }
    }

    /// <summary>WCF client of the router's AccessControlInterface (the operations the driver calls).</summary>
    public partial class AccessControlInterfaceClient : System.ServiceModel.ClientBase<AccessControlInterface>
    {
        /// <summary>
        /// Binding and endpoint address are both given in code, so ClientBase builds the channel
        /// from these two and needs no endpoint section in a configuration file.
        /// </summary>
        public AccessControlInterfaceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress)
        {
        }

        /// <summary>
        /// Each void method packs its arguments into the matching request message and calls the
        /// service channel. The reply contract has no body members, so nothing is returned, and any
        /// fault or transport failure is raised by the channel call because no method here catches
        /// it.
        /// </summary>
        public void @modifyDayExceptionGroup(DayExceptionGroup @dayExceptionGroup, DsrUUID @requestId)
        {
            base.Channel.@modifyDayExceptionGroup(new @modifyDayExceptionGroup(@dayExceptionGroup, @requestId));
        }

        /// <summary>
        /// The array-returning methods unwrap the return field and use ?? to swap a null for a new
        /// zero-length array, so callers can loop over the result without a null check; an empty
        /// result and an absent one look the same to the caller.
        /// </summary>
        public Schedule[] @findSchedules(string[] @id)
        {
            return base.Channel.@findSchedules(new @findSchedules(@id)).@return ?? new Schedule[0];
        }

        /// <summary>
        /// Sends the id and request id; returns nothing.
        /// </summary>
        public void @removeAccessPointMode(string @accessPointModeId, DsrUUID @requestId)
        {
            base.Channel.@removeAccessPointMode(new @removeAccessPointMode(@accessPointModeId, @requestId));
        }

        /// <summary>
        /// The duration goes out as given, with no range check.
        /// </summary>
        public void @pulseOpen(string @accessPointId, int @duration)
        {
            base.Channel.@pulseOpen(new @pulseOpen(@accessPointId, @duration));
        }

        public void @modifyDayPeriod(DayPeriod @dayPeriod, DsrUUID @requestId)
        {
            base.Channel.@modifyDayPeriod(new @modifyDayPeriod(@dayPeriod, @requestId));
        }

        /// <summary>
        /// A reply with no authorizations yields a zero-length array, never null.
        /// </summary>
        public Authorization[] @findAuthorizations(string[] @id)
        {
            return base.Channel.@findAuthorizations(new @findAuthorizations(@id)).@return ?? new Authorization[0];
        }

        public void @removeAuthorization(string @authorizationId, DsrUUID @requestId)
        {
            base.Channel.@removeAuthorization(new @removeAuthorization(@authorizationId, @requestId));
        }

        public void @addAuthorization(Authorization @authorization, DsrUUID @requestId)
        {
            base.Channel.@addAuthorization(new @addAuthorization(@authorization, @requestId));
        }

        /// <summary>
        /// The from and to values keep their DateTime Kind on the wire, so callers should pass the
        /// Kind they mean.
        /// </summary>
        public LogEntry[] @getLogsByDate(string @accessPointId, System.DateTime @from, System.DateTime @to)
        {
            return base.Channel.@getLogsByDate(new @getLogsByDate(@accessPointId, @from, @to)).@return ?? new LogEntry[0];
        }

        /// <summary>
        /// Null result becomes an empty array, as in getLogsByDate.
        /// </summary>
        public LogEntry[] @getNewLogs(string @accessPointId)
        {
            return base.Channel.@getNewLogs(new @getNewLogs(@accessPointId)).@return ?? new LogEntry[0];
        }

        public void @modifyAccessPointMode(AccessPointMode @accessPointMode, DsrUUID @requestId)
        {
            base.Channel.@modifyAccessPointMode(new @modifyAccessPointMode(@accessPointMode, @requestId));
        }

        public DayExceptionGroup[] @findDayExceptionGroups(string[] @id)
        {
            return base.Channel.@findDayExceptionGroups(new @findDayExceptionGroups(@id)).@return ?? new DayExceptionGroup[0];
        }

        public void @removeDayException(string @dayExceptionId, DsrUUID @requestId)
        {
            base.Channel.@removeDayException(new @removeDayException(@dayExceptionId, @requestId));
        }

        public DayPeriod[] @findDayPeriods(string[] @id)
        {
            return base.Channel.@findDayPeriods(new @findDayPeriods(@id)).@return ?? new DayPeriod[0];
        }

        public AccessPointMode[] @findAccessPointModes(string[] @id)
        {
            return base.Channel.@findAccessPointModes(new @findAccessPointModes(@id)).@return ?? new AccessPointMode[0];
        }

        public User[] @findUsers(string[] @id)
        {
            return base.Channel.@findUsers(new @findUsers(@id)).@return ?? new User[0];
        }

        /// <summary>
        /// The command object is passed unchanged into the field with the 1 suffix.
        /// </summary>
        public void @deviceSpecificCommand(string @accessPointId, DeviceSpecificCommandType @deviceSpecificCommand)
        {
            base.Channel.@deviceSpecificCommand(new @deviceSpecificCommand(@accessPointId, @deviceSpecificCommand));
        }

        public void @reloadAccessPointProvisioningData(string @accessPointId, DsrUUID @requestId)
        {
            base.Channel.@reloadAccessPointProvisioningData(new @reloadAccessPointProvisioningData(@accessPointId, @requestId));
        }

        /// <summary>
        /// The user array is passed by reference into the request and not copied.
        /// </summary>
        public void @removeUsersFromAuthorization(string[] @userId, string @authorizationId, DsrUUID @requestId)
        {
            base.Channel.@removeUsersFromAuthorization(new @removeUsersFromAuthorization(@userId, @authorizationId, @requestId));
        }

        public void @removeDayPeriod(string @dayPeriodId, DsrUUID @requestId)
        {
            base.Channel.@removeDayPeriod(new @removeDayPeriod(@dayPeriodId, @requestId));
        }

        /// <summary>
        /// Sends only the access point id; no request id is involved.
        /// </summary>
        public void @unlock(string @accessPointId)
        {
            base.Channel.@unlock(new @unlock(@accessPointId));
        }

        /// <summary>
        /// No ?? fallback is needed because DateTime is a value type and the result cannot be null.
        /// </summary>
        public System.DateTime @getDateTime(string @accessPointId)
        {
            return base.Channel.@getDateTime(new @getDateTime(@accessPointId)).@return;
        }

        /// <summary>
        /// The id-list methods send a request message with no members and apply the same
        /// empty-array fallback to the reply.
        /// </summary>
        public string[] @getAuthorizationIds()
        {
            return base.Channel.@getAuthorizationIds(new @getAuthorizationIds()).@return ?? new string[0];
        }

        /// <summary>
        /// Mirror of removeUsersFromAuthorization, with the same argument order.
        /// </summary>
        public void @addUsersToAuthorization(string[] @userId, string @authorizationId, DsrUUID @requestId)
        {
            base.Channel.@addUsersToAuthorization(new @addUsersToAuthorization(@userId, @authorizationId, @requestId));
        }

        public void @addAccessPointMode(AccessPointMode @accessPointMode, DsrUUID @requestId)
        {
            base.Channel.@addAccessPointMode(new @addAccessPointMode(@accessPointMode, @requestId));
        }

        public void @addDayPeriod(DayPeriod @dayPeriod, DsrUUID @requestId)
        {
            base.Channel.@addDayPeriod(new @addDayPeriod(@dayPeriod, @requestId));
        }

        public string[] @getDayExceptionIds()
        {
            return base.Channel.@getDayExceptionIds(new @getDayExceptionIds()).@return ?? new string[0];
        }

        public void @addDayExceptionGroup(DayExceptionGroup @dayExceptionGroup, DsrUUID @requestId)
        {
            base.Channel.@addDayExceptionGroup(new @addDayExceptionGroup(@dayExceptionGroup, @requestId));
        }

        public string[] @getUserIds()
        {
            return base.Channel.@getUserIds(new @getUserIds()).@return ?? new string[0];
        }

        public void @modifyDayException(DayException @dayException, DsrUUID @requestId)
        {
            base.Channel.@modifyDayException(new @modifyDayException(@dayException, @requestId));
        }

        public string[] @getScheduleIds()
        {
            return base.Channel.@getScheduleIds(new @getScheduleIds()).@return ?? new string[0];
        }

        public string[] @getAccessPointModeIds()
        {
            return base.Channel.@getAccessPointModeIds(new @getAccessPointModeIds()).@return ?? new string[0];
        }

        public void @modifySchedule(Schedule @schedule, DsrUUID @requestId)
        {
            base.Channel.@modifySchedule(new @modifySchedule(@schedule, @requestId));
        }

        /// <summary>
        /// Takes a single user id string, unlike the user arrays of the authorization methods.
        /// </summary>
        public void @removeUserCascading(string @userId, DsrUUID @requestId)
        {
            base.Channel.@removeUserCascading(new @removeUserCascading(@userId, @requestId));
        }

        public void @addUser(User @user, DsrUUID @requestId)
        {
            base.Channel.@addUser(new @addUser(@user, @requestId));
        }

        public void @addSchedule(Schedule @schedule, DsrUUID @requestId)
        {
            base.Channel.@addSchedule(new @addSchedule(@schedule, @requestId));
        }

        public string[] @getDayExceptionGroupIds()
        {
            return base.Channel.@getDayExceptionGroupIds(new @getDayExceptionGroupIds()).@return ?? new string[0];
        }

        public void @modifyUser(User @user, DsrUUID @requestId)
        {
            base.Channel.@modifyUser(new @modifyUser(@user, @requestId));
        }

        public void @addDayException(DayException @dayException, DsrUUID @requestId)
        {
            base.Channel.@addDayException(new @addDayException(@dayException, @requestId));
        }

        public void @modifyAuthorization(Authorization @authorization, DsrUUID @requestId)
        {
            base.Channel.@modifyAuthorization(new @modifyAuthorization(@authorization, @requestId));
        }

        /// <summary>
        /// A null result becomes an empty array.
        /// </summary>
        public DayException[] @findDayExceptions(string[] @id)
        {
            return base.Channel.@findDayExceptions(new @findDayExceptions(@id)).@return ?? new DayException[0];
        }

        /// <summary>
        /// Sends only the access point id, like unlock.
        /// </summary>
        public void @lock(string @accessPointId)
        {
            base.Channel.@lock(new @lock(@accessPointId));
        }

        public string[] @getDayPeriodIds()
        {
            // Returns a zero-length array instead of null when the reply carries no ids.
            return base.Channel.@getDayPeriodIds(new @getDayPeriodIds()).@return ?? new string[0];
        }
    }
}
