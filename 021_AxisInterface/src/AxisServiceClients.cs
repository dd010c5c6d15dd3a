namespace AxisInterface
{
    using System;
    using System.ServiceModel;
    using System.ServiceModel.Channels;

    /// <summary>
    /// Builds the SOAP 1.2 / HTTP digest clients of one device at http(s)://address:port/vapix/services,
    /// with the binding that SetupElevatorSubcontroller builds for the GPIO service.
    /// </summary>
    internal static class AxisServiceClients
    {
        internal const string VAPIX_SERVICES = "/vapix/services";

        internal static T Create<T>(bool ssl, string address, int port, string path, Func<Binding, EndpointAddress, T> make) where T : class
        {
            var encoding = new TextMessageEncodingBindingElement { MessageVersion = MessageVersion.Soap12, WriteEncoding = System.Text.Encoding.UTF8 };
            HttpTransportBindingElement transport = ssl ? new HttpsTransportBindingElement() : new HttpTransportBindingElement();
            transport.AuthenticationScheme = System.Net.AuthenticationSchemes.Digest;
            transport.MaxReceivedMessageSize = 2147483647;
            transport.MaxBufferSize = 2147483647;
            transport.KeepAliveEnabled = true;
            var binding = new CustomBinding(encoding, transport)
            {
                ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0),
                SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0)
            };
            string url = (ssl ? "https://" : "http://") + address + ":" + port.ToString() + path;
            T client = make(binding, new EndpointAddress(url));
            // Mono's HTTP channel takes the digest user from ClientCredentials.UserName only; the callers set HttpDigest.
            var factory = (ChannelFactory)client.GetType().GetProperty("ChannelFactory").GetValue(client, null);
            // Mono takes [XmlSerializerFormat] from each operation only, not from the contract: hand it to the operations.
            var format = (XmlSerializerFormatAttribute)Attribute.GetCustomAttribute(factory.Endpoint.Contract.ContractType, typeof(XmlSerializerFormatAttribute));
            if (format != null)
                foreach (var op in factory.Endpoint.Contract.Operations)
                    if (op.Behaviors.Find<System.ServiceModel.Description.XmlSerializerOperationBehavior>() == null)
                        op.Behaviors.Add(new System.ServiceModel.Description.XmlSerializerOperationBehavior(op, format));
            factory.Opening += (s, e) =>
            {
                var digest = factory.Credentials.HttpDigest.ClientCredential;
                factory.Credentials.UserName.UserName = digest.UserName;
                factory.Credentials.UserName.Password = digest.Password;
            };
            return client;
        }

        /// <summary>The metadata (event) stream of the device, read by the media parser.</summary>
        internal static string EventStreamUrl(bool ssl, string address, int port)
        {
            return string.Format("{0}://{1}:{2}/axis-media/media.amp?video=0&audio=0&event=on", ssl ? "https" : "http", address, port);
        }
    }
}
