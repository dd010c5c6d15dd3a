/*
 * Holds the controller's load-time constants and sets up an elevator subcontroller by pushing a
 * 16-port GPIO configuration to an Axis device over SOAP. SetupElevatorSubcontroller builds a
 * custom binding with SOAP 1.2 text encoding over HTTP or HTTPS, chosen by SSL. It points that
 * binding at the peripheral's address plus the VAPIX service path and signs in with the
 * controller's Username and Password using HTTP digest. It then sends every port in one SetPort
 * call, and the request timeouts come from AxisManager.MaxRequestWaitTime.
 */
namespace AxisInterface
{
using System;
using System.Text;
using System.ServiceModel.Channels;
using System.ServiceModel;
using IS2000Common;
using IS2000Common.BaseClass;
using System.Collections.Generic;



///////////////////////////////////////////
// CLASS NAME:		AxisController
// FILENAME:        AxisController.cs
// LOCATION:        Source/AxisInterface
///////////////////////////////////////////
	/// <summary>
	/// Encapsulates all the functionality of an Axis Communications Controller
	/// </summary>
internal partial class AxisController : WebAccessControlController
{

	// Load-time entities


	internal static readonly string VAPIX_SERVICE = "/vapix/services";
	internal static readonly string VAPIX_IO = "/vapix/axrio";
	internal static readonly string AXIS_INI_FILE = "axis2000.ini";
	internal static readonly int MAX_EVENTS = 100;
	internal static readonly int SYTEM_HEARTBEAT_INTERVAL = 10;	// secs
	internal static readonly int MAX_MISSED_HEARTBEATS = 2;
	/// <summary>
	/// 30 * 1000 = 30000 milliseconds, that is 30 seconds.
	/// </summary>
	internal static readonly int GET_SYSTEM_DATE_TIME_TIMEOUT_MS = (30 * 1000);

	private static readonly string DocumentHeader = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>";

	// IO PORTS

	internal static readonly int A1001_VIRTUAL_IO = 32;
	

    private delegate void ProcessSystemDate();

    /// <summary>
    /// anp supplies the IP address, port and subcontroller address used to name the ports;
    /// activeIsGround decides whether each output's active state is "closed" or "open".
    /// </summary>
    private void SetupElevatorSubcontroller(AxisObjects.AxisNetworkPeripheral anp, bool activeIsGround)
    {
        AxisGPIOService.AxisGPIOPortClient gpioClient;
        List<AxisGPIOService.Port> ports = new List<AxisGPIOService.Port>();

        // The encoding element is added before the transport because a custom binding needs its
        // transport element last. Both transport elements are configured below, but only the one
        // added here is used, and the settings are applied before the binding is built from this
        // collection.
        var customBinding = new BindingElementCollection();
        var httpTransportBindingElement = new HttpTransportBindingElement();
        var httpsTransportBindingElement = new HttpsTransportBindingElement();
        var textMessageEncodingBindingElement = new TextMessageEncodingBindingElement();
        customBinding.Add(textMessageEncodingBindingElement);

        if (SSL)
        {
            customBinding.Add(httpsTransportBindingElement);
        }
        else
        {
            customBinding.Add(httpTransportBindingElement);
        }

        textMessageEncodingBindingElement.MaxReadPoolSize = 64;
        textMessageEncodingBindingElement.MaxWritePoolSize = 16;
        textMessageEncodingBindingElement.MessageVersion = System.ServiceModel.Channels.MessageVersion.Soap12;
        textMessageEncodingBindingElement.WriteEncoding = System.Text.Encoding.UTF8;

        httpTransportBindingElement.ManualAddressing = false;
        // 2147483647 is int.MaxValue, which lifts the buffer and message size limits.
        httpTransportBindingElement.MaxBufferPoolSize = 2147483647;
        httpTransportBindingElement.MaxReceivedMessageSize = 2147483647;
        httpTransportBindingElement.AllowCookies = false;
        httpTransportBindingElement.BypassProxyOnLocal = false;
        httpTransportBindingElement.DecompressionEnabled = true;
        httpTransportBindingElement.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard;
        httpTransportBindingElement.KeepAliveEnabled = true;
        httpTransportBindingElement.MaxBufferSize = 2147483647;
        httpTransportBindingElement.Realm = "";
        httpTransportBindingElement.TransferMode = System.ServiceModel.TransferMode.Buffered;
        httpTransportBindingElement.UnsafeConnectionNtlmAuthentication = false;
        httpTransportBindingElement.UseDefaultWebProxy = true;
        // Digest matches the HttpDigest client credentials set on the client below.
        httpTransportBindingElement.AuthenticationScheme = System.Net.AuthenticationSchemes.Digest;

        httpsTransportBindingElement.ManualAddressing = false;
        httpsTransportBindingElement.MaxBufferPoolSize = 2147483647;
        httpsTransportBindingElement.MaxReceivedMessageSize = 2147483647;
        httpsTransportBindingElement.AllowCookies = false;
        httpsTransportBindingElement.BypassProxyOnLocal = false;
        httpsTransportBindingElement.DecompressionEnabled = true;
        httpsTransportBindingElement.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard;
        httpsTransportBindingElement.KeepAliveEnabled = true;
        httpsTransportBindingElement.MaxBufferSize = 2147483647;
        httpsTransportBindingElement.Realm = "";
        httpsTransportBindingElement.TransferMode = System.ServiceModel.TransferMode.Buffered;
        httpsTransportBindingElement.UnsafeConnectionNtlmAuthentication = false;
        httpsTransportBindingElement.UseDefaultWebProxy = true;
        httpsTransportBindingElement.AuthenticationScheme = System.Net.AuthenticationSchemes.Digest;

        string axisUrl;
        if (!SSL)
        {
            axisUrl = "http://" + anp.ipAddress + ":" + anp.Port.ToString() + AxisController.VAPIX_SERVICE;
        }
        else
        {
            axisUrl = "https://" + anp.ipAddress + ":" + anp.Port.ToString() + AxisController.VAPIX_SERVICE;
        }            
        // Every connection to this scheme, host and port through ServicePointManager then picks
        // its local endpoint through BindIPEndpointCallback.
        System.Net.ServicePointManager.FindServicePoint(new Uri(axisUrl)).BindIPEndPointDelegate =
            new System.Net.BindIPEndPoint(BindIPEndpointCallback);

        var serviceEndpoint = new EndpointAddress(axisUrl);

        // TimeSpan(0, n, 0) reads MaxRequestWaitTime as minutes for both the send and receive
        // timeouts.
        gpioClient = new AxisGPIOService.AxisGPIOPortClient(new CustomBinding(customBinding)
        {
            ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0),
            SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0),
            Name = "GPIOBinding"
        }, serviceEndpoint);


        gpioClient.ClientCredentials.HttpDigest.ClientCredential.UserName = this.Username;
        gpioClient.ClientCredentials.HttpDigest.ClientCredential.Password = this.Password;
        gpioClient.ClientCredentials.HttpDigest.AllowedImpersonationLevel = System.Security.Principal.TokenImpersonationLevel.Impersonation;

        // Ports 0 to 15 are all set as open-collector outputs and start inactive. For example,
        // subcontroller address "2" and i = 3 give the name "2.O3 Floor".
        for(int i = 0; i < 16; i++)
        {
            AxisGPIOService.Port port = new AxisGPIOService.Port();
            port.PortId = i.ToString();
            port.CurrentMode = "OpenCollectorOutput";
            port.OutputProperties = new AxisGPIOService.Properties();
            port.OutputProperties.NiceName = anp.SubControllerAddress + ".O" + i.ToString() + " Floor";
            port.Active = false;
            // ActiveSpecified must be true or the serializer omits Active, so the false value
            // would never reach the device.
            port.ActiveSpecified = true;

            if (activeIsGround)
            {
                port.OutputProperties.ActiveState = "closed";
            }
            else
            {
                port.OutputProperties.ActiveState = "open";
            }
            ports.Add(port);

        }
        // All 16 ports go in one request, and this method catches nothing, so any communication
        // fault or SOAP fault reaches the caller.
        gpioClient.SetPort(ports.ToArray());
    }
    
}
}
