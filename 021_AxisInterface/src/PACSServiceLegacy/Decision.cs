using System;
using System.CodeDom.Compiler;
using System.Xml.Serialization;

namespace AxisInterface.PACSServiceLegacy
{
    [GeneratedCode("System.Xml", "4.6.1087.0")]
    [Serializable]
    [XmlType(Namespace = "http://www.onvif.org/ver10/accesscontrol/wsdl")]
    public enum Decision
    {
        Granted,

        Denied
    }
}
