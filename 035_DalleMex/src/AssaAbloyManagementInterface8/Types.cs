// Data types of the door service router's ManagementInterface (svcutil shape, XmlSerializer): only the members the
// driver reads. Elements are unqualified, as the router writes them.
using System;
using System.Xml.Serialization;

namespace DalleMex.AssaAbloyManagementInterface8
{
    [XmlType(Namespace = "")]
    public class AccessPoint
    {
        public string id;
        public string serialNumber;
        public AccessPointType accessPointType;
        [XmlElement("accessPointAttributes")] public AccessPointAttributeValue[] accessPointAttributes = new AccessPointAttributeValue[0];
        public bool confirmed;
        public bool online;
        public SyncStatus syncStatus;
    }

    [XmlType(Namespace = "")]
    public class AccessPointType
    {
        public string id;
    }

    [XmlType(Namespace = "")]
    public class AccessPointAttributeValue
    {
        [XmlAttribute] public AccessPointAttribute name;
        [XmlText] public string Value;
    }

    [XmlType(Namespace = "")]
    public class accessPointStatus
    {
        public AccessPoint accessPoint;
    }

    public enum SyncStatus { SYNCHRONIZED, PENDING, OUT_OF_SYNC }
    public enum AccessPointAttribute { DESCRIPTION, FIRMWARE_VERSION, BATTERY_LEVEL, LOCK_STATE, DOOR_STATE }
    public enum EntityType { }
    public enum FaultCode { }
}
