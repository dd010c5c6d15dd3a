/*
 * Reads the device's trigger and macro actions once through _triggerAndMacroActionService, indexes
 * them by name, and adds a fixed set of new actions only when the requested name is absent. Each
 * new action is a NewActionConfiguration with a template token and a parameter array. It is sent
 * with AddActionConfiguration, and the returned ID goes into the same name-to-ID map the caller
 * receives. The requests read controller state shared with the rest of the class: SSL, Port,
 * Username, Password, MajorFirmware, MinorFirmware and the door-token lists _doors and
 * _doorsLegacy. Door-related names index into those lists, so the lists must already hold their
 * entries when such a name is requested.
 */
using Chilkat;
using IS2000Common.BaseClass;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Remoting.Metadata.W3cXsd2001;
using System.Security.Cryptography.X509Certificates;
using File = System.IO.File;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Ensure this interface contains a particular trigger configuration.
        /// </summary>
        /// <param name="configuration"></param>
        /// <param name="parameters"></param>
        /// <param name="mapping"></param>
        private void EnsureActionConfiguration(string configuration, Dictionary<string, string> parameters, out Dictionary<string, string> mapping)
        {
            // Builds a map from action name to device configuration ID. If the requested name is
            // not on the device, this also creates the actions tied to that name. On normal return
            // the mapping holds every action the device reported plus any created here. Callers
            // can therefore find companion names, such as the VirtualIO actions, from a single
            // call. Only the names in the switch create anything. Any other missing name returns
            // the mapping exactly as the device reported it. The device list is read once, so
            // actions added elsewhere during this call are not seen.
            TriggerAndMacroActionService.ActionConfiguration[] configs = _triggerAndMacroActionService.GetActionConfigurations();
            // One request object per action: a new instance is assigned before each action is
            // built, so no name, template or parameter array carries over from the action before
            // it.
            TriggerAndMacroActionService.NewActionConfiguration newconfig;
            // Collects the parameters of the action being built. It is replaced with a new list
            // for every action and copied into the request with ToArray once complete.
            List<TriggerAndMacroActionService.ActionParameter> plist;
            // Holds the ID returned by the most recent AddActionConfiguration call. Each case
            // copies it into mapping straight away, because the next creation overwrites it.
            string result = string.Empty;
            // Starts empty on every call and is shared by the actions within one case. The Mantrap
            // case sets it once and reads it four times. The FirstPersonIn blocks rebuild it
            // before each door command because their virtual-input companions point it at another
            // endpoint.
            string url = string.Empty;
            string localip = string.Empty;

            // Created right after the single read, so the out value is set on every normal return,
            // including when nothing is created.
            mapping = new Dictionary<string, string>();

            // Each ConfigurationID comes straight from the device list, so a mapping value is the
            // identifier the device uses for that action.
            foreach (TriggerAndMacroActionService.ActionConfiguration config in configs)
            {
                // The device may report more than one action with the same name. Only the first
                // one's ID is kept, and this check stops Dictionary.Add from throwing on the
                // repeat.
                if (!mapping.ContainsKey(config.Name))
                {
                    // Only reached for a name not yet in the map. A device entry whose Name is
                    // null makes the ContainsKey check above throw ArgumentNullException before
                    // anything is created. A null configuration argument does the same at the
                    // check after this loop.
                    mapping.Add(config.Name, config.ConfigurationID);
                }
            }

            // The lookup is exact and case-sensitive. Some requested names are never used as an
            // action name, such as "Mantrap", "FirstPersonIn0" and "FirstPersonIn1". For those,
            // this check never skips the switch.
            if (!mapping.ContainsKey(configuration))
            {
                // Each case creates its actions one after another and records each ID right after
                // it is created. If a device call throws partway, the actions already created stay
                // on the device and the caller gets no mapping. A later call finds them in the
                // device list.
                switch (configuration)
                {
                    // Creates two actions: relay port 0 driven high, and a call back to the device
                    // that activates virtual input 1. Both use fixed names, so once "IO1High"
                    // exists a later call skips this case.
                    case "IO1High":
                        // .. -> Relay IO 1 High
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // The relay action's list holds exactly three entries: port, state and
                        // duration. A new list matters here because plist is reused by every
                        // action in the method.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        // A new ActionParameters container is attached to the request before the
                        // finished array is assigned into it.
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        newconfig.Name = "IO1High";
                        // The relay template does not depend on SSL. Only the notification actions
                        // switch between the http and https template tokens.
                        newconfig.TemplateToken = "com.axis.action.fixed.io.toggle";
                        // Relay ports here count from 0 and virtual input ports count from 1. IO1
                        // uses relay 0 and virtual input 1; IO2 uses relay 1 and virtual input 2.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "port", Value = "0" });
                        // The four relay actions differ only in port and state: IO1High is port 0
                        // high, IO1Low port 0 low, IO2High port 1 high and IO2Low port 1 low.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "state", Value = "high" });
                        // Every relay action passes duration "0"; no case sets another value.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "duration", Value = "0" });
                        // ToArray copies the list as it stands at this moment, so it must come
                        // after the last Add. For this relay action the array holds three
                        // parameters.
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // The first call in this case that changes the device. Everything before
                        // it only builds the request locally, so a throw earlier in the case
                        // leaves the device untouched.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // The key must match the name set on newconfig above. If they differ, the
                        // outer check will not find this action next time and will create it
                        // again.
                        mapping.Add("IO1High", result);

                        // .. -> Virtual IO 1 High
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Reassigned so the notification parameters are not appended to the three
                        // relay parameters still held in the previous list.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // The companion's name is not the requested name, so the outer check never
                        // looks at it. Its only protection against duplicates is that the relay
                        // action is created first in the same call.
                        newconfig.Name = "VirtualIO1High";
                        // The SSL flag chooses the template, the URL scheme and the extra
                        // certificate parameter together, so all three always agree.
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // {0} is the controller's Port, the network port the action calls back on.
                        // The port= value in the query is the virtual input number. Example: SSL
                        // true and Port 443 give the https scheme, :443 after the loopback address
                        // and port=1 at the end of the query.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=1", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=1", Port);
                        // Carries the full request address built above, including the virtual
                        // input number.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        // Empty here. In the door-control actions the same parameter carries the
                        // command and the door token instead.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                        // message is an empty string in every notification action the method
                        // creates.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        // The device's Username and Password are stored in the action so the call
                        // back to the device carries credentials. Existing names are never
                        // recreated, so a later credential change does not reach actions already
                        // on the device.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        // No proxy is configured. Host, port, login and password are each sent as
                        // empty strings in every notification action.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        // Added only for the HTTPS template; the HTTP template never receives this
                        // parameter.
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        // With SSL true the array holds eleven parameters: upload_url, parameters,
                        // message, login, password, four proxy fields, qos and
                        // validate_server_cert. With SSL false it holds ten.
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Creates the companion on the device. If this throws, the relay action
                        // from the first call stays without its companion. The next call then
                        // skips the whole case, because IO1High already exists.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // Dictionary.Add throws ArgumentException on an existing key. This case
                        // therefore assumes "VirtualIO1High" is absent whenever "IO1High" is. By
                        // the time this runs, the relay action above already exists on the device.
                        mapping.Add("VirtualIO1High", result);
                        // Example: for a device that reported five distinctly named actions,
                        // mapping holds seven entries after this break.
                        break;
                    // Same pattern as IO1High, but the relay state is low and the virtual input is
                    // cleared through deactivate.cgi.
                    case "IO1Low":
                        // .. -> Relay IO 1 Low
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Same three-parameter relay request as IO1High, built from fresh objects.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        // Relay requests carry no login, proxy or SSL-related parameters; they set
                        // only the three relay fields.
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        newconfig.Name = "IO1Low";
                        newconfig.TemplateToken = "com.axis.action.fixed.io.toggle";
                        // Relay port 0 again, so IO1Low and IO1High drive the same output to
                        // opposite states.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "port", Value = "0" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "state", Value = "low" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "duration", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Creates the low relay action. Its ID goes into mapping under the same
                        // literal name set above.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add("IO1Low", result);

                        // .. -> Virtual IO 1 Low
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Fresh list for the deactivate companion. Its entries mirror
                        // VirtualIO1High except for the address.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // Nothing in the request ties this action to VirtualIO1High. The pairing
                        // comes only from both addresses naming virtual input 1.
                        newconfig.Name = "VirtualIO1Low";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Clears virtual input 1, which the IO1High companion sets.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=1", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=1", Port);
                        // url now holds the deactivate address for virtual input 1 and is not read
                        // again in this call.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Creates the deactivate companion. As with IO1High, a throw here leaves
                        // the relay action on the device, and later calls skip the case.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // Throws ArgumentException if the device already listed VirtualIO1Low
                        // while IO1Low was missing. By that point the relay action above has
                        // already been created.
                        mapping.Add("VirtualIO1Low", result);
                        break;
                    // Relay port 1 driven high, with virtual input 2 activated.
                    case "IO2High":
                        // .. -> Relay IO 2 High
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Relay action for the second output, built from fresh objects like the
                        // IO1 ones.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // The IO2 names drive relay port 1, set in the parameter list below.
                        newconfig.Name = "IO2High";
                        newconfig.TemplateToken = "com.axis.action.fixed.io.toggle";
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "port", Value = "1" });
                        // State high pairs this with IO2Low, which drives the same relay port low.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "state", Value = "high" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "duration", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Creates the IO2 relay action and returns the ID recorded under the
                        // requested name.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add("IO2High", result);

                        // .. -> Virtual IO 2 High
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Fresh list for the IO2 companion, which activates virtual input 2.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // Companion for virtual input 2. Like the IO1 companions, it is guarded
                        // only through the relay name.
                        newconfig.Name = "VirtualIO2High";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Same address pattern as the IO1 companions, with port=2 in the query.
                        // Example: SSL false and Port 8080 give the http scheme, :8080 after the
                        // loopback address and port=2 at the end.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=2", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=2", Port);
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // When the case breaks, mapping has two new entries: IO2High and
                        // VirtualIO2High.
                        mapping.Add("VirtualIO2High", result);
                        break;
                    // Relay port 1 driven low, with virtual input 2 cleared.
                    case "IO2Low":
                        // .. -> Relay IO 2 Low
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Fresh request for the second relay's low state.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        newconfig.Name = "IO2Low";
                        newconfig.TemplateToken = "com.axis.action.fixed.io.toggle";
                        // Port 1 with state low undoes what IO2High sets on the same relay.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "port", Value = "1" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "state", Value = "low" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "duration", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add("IO2Low", result);

                        // .. -> Virtual IO 2 Low
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Deactivate companion for virtual input 2.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // Clears virtual input 2, which VirtualIO2High activates.
                        newconfig.Name = "VirtualIO2Low";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Only the script name, deactivate.cgi instead of activate.cgi, separates
                        // this address from the IO2High companion's.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=2", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=2", Port);
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // Last of the four IO cases. Each adds exactly two entries to mapping when
                        // it runs to completion.
                        mapping.Add("VirtualIO2Low", result);
                        break;
                    // Creates four door-control calls back to the device: lockdown and lockdown
                    // release for door indexes 0 and 1. Whichever door list the firmware check
                    // selects must hold at least two entries, or indexing [1] throws. No action is
                    // named "Mantrap" itself, so the outer check does not gate this case.
                    case "Mantrap":
                        // Only the first of the four names is checked. If it exists, the case adds
                        // nothing, even when the other three are missing. If it is absent but any
                        // of the other three exists, a later Add throws ArgumentException, after
                        // the actions before it are already on the device.
                        if (mapping.ContainsKey("Mantrap Lock Door 1")) break;
                        // .. -> Mantrap Lock 
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // The mantrap actions have no relay part. All four are door-control
                        // notifications sent to the doorcontrol address built below.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // Names count doors from 1 while the door lists count from 0. "Door 1"
                        // uses index 0 and "Door 2" uses index 1.
                        newconfig.Name = "Mantrap Lock Door 1";
                        // The template follows SSL, matching the scheme of the doorcontrol address
                        // set next.
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Assigned once here and reused by the three mantrap actions below, which
                        // never assign url themselves. This line must stay ahead of them.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                        // Uses the shared address just built. The three later mantrap actions pass
                        // the same value.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });                       
                        // Firmware 1.50 and above, including a higher major, reads _doors. Older
                        // versions read _doorsLegacy. Example: 1.50, 1.75 and 2.0 use _doors; 1.49
                        // uses _doorsLegacy.
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {
                            // The token selects which door the command acts on. It is fixed into
                            // the action when created, so later token changes do not reach an
                            // action that already exists.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownDoor&Token={0}", _doors[0].token) });
                        }
                        else
                        {
                            // Older firmware takes the token from _doorsLegacy[0]. The command
                            // text is the same as in the newer branch; only the list differs.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownDoor&Token={0}", _doorsLegacy[0].token) });
                        }                        
                        // The remaining parameters match those of the virtual-input actions: empty
                        // message, the controller's credentials, empty proxy fields and qos.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        // Username and Password are read from the controller at the moment the
                        // request is built.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        // The same counts as the virtual-input actions: eleven parameters with
                        // SSL, ten without.
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // If this call throws, mapping gains nothing, and a later Mantrap call
                        // checks the same first name again.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // The key is taken from newconfig.Name so it always matches the name
                        // stored on the device.
                        mapping.Add(newconfig.Name, result);

                        // .. -> Mantrap Lock Door 2
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Fresh list and request for the second door. Only the name and the door
                        // index differ from the first lock action.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        newconfig.Name = "Mantrap Lock Door 2";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // url still holds the doorcontrol address from the first mantrap action.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        // The firmware test runs again for each action. All four read the same
                        // MajorFirmware and MinorFirmware, so within one call they pick the same
                        // door list.
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {                            
                            // Index 1 is the second door. If the selected list has one entry, this
                            // throws after Mantrap Lock Door 1 is already on the device. Later
                            // calls then stop at the check on that name, so door 2's actions are
                            // not added by this case.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownDoor&Token={0}", _doors[1].token) });
                        }
                        else
                        {                            
                            // Older-firmware counterpart for the second door, read from
                            // _doorsLegacy[1].
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownDoor&Token={0}", _doorsLegacy[1].token) });
                        }                        
                        // From here the parameters match the first lock action exactly.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Second device change in this case. If it fails, Mantrap Lock Door 1 is
                        // already present on the device.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // Both lock actions are now in mapping; the two release actions follow.
                        mapping.Add(newconfig.Name, result);

                        // .. -> Mantrap Unlock 
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Start of the release pair, which follows the same sequence: door index
                        // 0, then door index 1.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // LockDownReleaseDoor releases the lockdown that the matching lock action
                        // sets on the same door index.
                        newconfig.Name = "Mantrap Unlock Door 1";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Same doorcontrol address as the two lock actions.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {                            
                            // Same firmware rule as the lock actions, so lock and release always
                            // target the same door list.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownReleaseDoor&Token={0}", _doors[0].token) });
                        }
                        else
                        {                            
                            // The older-firmware release for the first door uses _doorsLegacy[0],
                            // the same token as the older-firmware Mantrap Lock Door 1.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc:LockDownReleaseDoor&Token={0}", _doorsLegacy[0].token) });
                        }                        
                        // Apart from the command, the parameters repeat those of the lock actions.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // Third of the four mantrap entries added in this call.
                        mapping.Add(newconfig.Name, result);

                        // .. -> Mantrap Unlock Door 2
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        // Final mantrap action: the release for the second door.
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();

                        // Release action for door index 1, pairing with "Mantrap Lock Door 2".
                        newconfig.Name = "Mantrap Unlock Door 2";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // upload_url still holds the doorcontrol address set before the first lock
                        // action.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {                            
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3ALockDownReleaseDoor&Token={0}", _doors[1].token) });
                        }
                        else
                        {                            
                            // Older-firmware branch for the second door's release, reading
                            // _doorsLegacy[1].
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3ALockDownReleaseDoor&Token={0}", _doorsLegacy[1].token) });
                        }                        
                        // The remaining parameters are the same as in the other three mantrap
                        // actions.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // With all four added, the next Mantrap call finds Mantrap Lock Door 1 and
                        // returns without creating anything.
                        mapping.Add(newconfig.Name, result);
                        // Example: a device that reported three unrelated actions returns seven
                        // entries after this break.
                        break;
                    // Creates unlock and lock actions for door index 0. Each is followed by a call
                    // back to the device on virtual input 20: activate after unlock, deactivate
                    // after lock. The outer check never matches this name, so the two inner checks
                    // are what stop repeated calls from creating duplicates.
                    case "FirstPersonIn0":
                        // Only the unlock name is checked, but its VirtualIO companion is added
                        // below as well. Add throws if the companion exists without the unlock
                        // action.
                        if (!mapping.ContainsKey("FirstPersonIn Unlock Door 0"))
                        {
                            // The unlock command for door index 0 goes to the doorcontrol address,
                            // like the mantrap commands.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            // Set here because this case starts with no doorcontrol address;
                            // nothing from other cases is shared.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            // The enclosing check tests this name. A later call that finds it
                            // skips both this action and its VirtualIO companion.
                            newconfig.Name = "FirstPersonIn Unlock Door 0";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Same firmware rule as the mantrap actions: 1.50 and above use
                            // _doors; lower versions use _doorsLegacy.
                            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                            {
                                // Needs at least one entry in the selected door list for index 0.
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[0].token) });
                            }
                            else
                            {
                                // UnlockDoor with the first older-firmware token; only the list
                                // differs from the newer branch.
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[0].token) });
                            }
                            // url holds the doorcontrol address set at the start of this block.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // If this throws, neither unlock action exists, and the next call runs
                            // this block again.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            // Once this name is on the device, later calls skip the unlock block.
                            mapping.Add(newconfig.Name, result);

                            // The companion request is built only after the unlock action has been
                            // added.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            // The name ends in VirtualIO. The case's checks test only the unlock
                            // and lock names, never this one.
                            newconfig.Name = "FirstPersonIn Unlock Door 0 VirtualIO";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Virtual input 20 is set when door 0 is unlocked and cleared by the
                            // lock companion below. Door 1 uses virtual input 21 the same way.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=20", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=20", Port);
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            // parameters is empty for the virtual-input companion; only the door
                            // commands fill it.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // If this throws, the unlock action stays on the device. Later calls
                            // skip this block, so this companion is not attempted again.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            mapping.Add(newconfig.Name, result);
                        }

                        // Checked separately from the unlock block, so either pair can be created
                        // on its own.
                        if (!mapping.ContainsKey("FirstPersonIn Lock Door 0"))
                        {
                            // Lock action for door index 0, sent to the same doorcontrol address
                            // as the unlock action.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            // Reassigned because the unlock block leaves url pointing at the
                            // virtual input endpoint. It is also needed when the unlock block was
                            // skipped.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            newconfig.Name = "FirstPersonIn Lock Door 0";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Evaluated again here, separately from the unlock block's test.
                            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                            {
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("format=simple&action=tdc%3ALockDoor&Token={0}", _doors[0].token) });
                            }
                            else
                            {
                                // LockDoor for the first door on older firmware, read from
                                // _doorsLegacy[0].
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[0].token) });
                            }
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // Creates the lock action. A throw here leaves in place any unlock
                            // pair created earlier in this call.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            // Once this name is on the device, later calls skip the lock block.
                            mapping.Add(newconfig.Name, result);

                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            // Created right after the lock action, so the device clears virtual
                            // input 20 alongside it.
                            newconfig.Name = "FirstPersonIn Lock Door 0 VirtualIO";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Deactivates port 20, pairing with the activate call in the unlock
                            // companion.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=20", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=20", Port);
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // Last creation in this case. If neither pair existed beforehand,
                            // mapping gains four entries: both door actions and both VirtualIO
                            // companions.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            mapping.Add(newconfig.Name, result);
                        }
                        // Example: on a device that already has only FirstPersonIn Unlock Door 0,
                        // the first block is skipped and the lock pair is created, so the call
                        // returns with two new entries.
                        break;
                    // Same pattern as FirstPersonIn0, but for door index 1 with virtual input 21.
                    // The selected door list needs at least two entries.
                    case "FirstPersonIn1":
                        // Gate for the door-1 unlock pair. Door-0 and door-1 names never overlap,
                        // so FirstPersonIn0 and FirstPersonIn1 can be requested in either order.
                        if (!mapping.ContainsKey("FirstPersonIn Unlock Door 1"))
                        {
                            // Door-1 unlock command to the doorcontrol address.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            // Set here because this case starts with no doorcontrol address.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            newconfig.Name = "FirstPersonIn Unlock Door 1";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Same firmware rule as above. The index 1 below needs a second entry
                            // in whichever list it selects.
                            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                            {
                                // If _doors has fewer than two entries, this index throws before
                                // anything is created in this call.
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[1].token) });
                            }
                            else
                            {
                                // Older-firmware branch for door index 1, reading _doorsLegacy[1].
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[1].token) });
                            }
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            // Once this name is on the device, later calls do not rebuild the
                            // door-1 unlock pair.
                            mapping.Add(newconfig.Name, result);

                            // The door-1 companion is built only after the unlock action has been
                            // added.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            newconfig.Name = "FirstPersonIn Unlock Door 1 VirtualIO";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Virtual input 21 is set on unlock of door index 1 and cleared by the
                            // lock companion below.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=21", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port=21", Port);
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // A throw here leaves the door-1 unlock action on the device without
                            // this companion, and later calls skip the block.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            mapping.Add(newconfig.Name, result);
                        }

                        // Checked separately from the unlock block, so the lock pair can be
                        // created even when the unlock pair already exists.
                        if (!mapping.ContainsKey("FirstPersonIn Lock Door 1"))
                        {
                            // Door-1 lock action, gated only by its own name.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            // Reassigned because the unlock block leaves url on the virtual input
                            // endpoint, or never ran.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            newconfig.Name = "FirstPersonIn Lock Door 1";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                            {
                                // LockDoor with the second door's token. If _doors has fewer than
                                // two entries, this throws, possibly after the unlock pair was
                                // already created in this call.
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doors[1].token) });
                            }
                            else
                            {
                                // Older-firmware branch reading _doorsLegacy[1].
                                plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[1].token) });
                            }
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            mapping.Add(newconfig.Name, result);

                            // Deactivate companion, built right after the lock action.
                            newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                            plist = new List<TriggerAndMacroActionService.ActionParameter>();
                            newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                            newconfig.Name = "FirstPersonIn Lock Door 1 VirtualIO";
                            newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                            // Deactivates port 21, pairing with the activate call in the unlock
                            // companion.
                            url = SSL ? string.Format("https://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=21", Port) : string.Format("http://127.0.0.1:{0}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port=21", Port);
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "" });
                            if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                            newconfig.Parameters.Parameter = plist.ToArray();
                            // Last device change for door 1. If both pairs were absent beforehand,
                            // this call adds four entries.
                            result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                            mapping.Add(newconfig.Name, result);
                        }
                        // Unlike the Mantrap case, each pair here has its own gate, so a partly
                        // present set is completed rather than skipped.
                        break;
                    // Creates one door-control call back to the device for door index 0.
                    // parameters must not be null and must contain "ReaderMode"; otherwise this
                    // throws NullReferenceException or KeyNotFoundException. The chosen command is
                    // fixed when the action is created. Because existing names are skipped, a
                    // later change to ReaderMode does not alter an action already on the device.
                    case "ReaderModeOnInput D0 Active":
                        // No inner check is needed here. The outer check already tests this exact
                        // name, so an existing action skips the case.
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        // Each ReaderMode case builds its own doorcontrol address, because url
                        // starts empty on every call.
                        url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                        newconfig.Name = "ReaderModeOnInput D0 Active";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Same firmware rule as above, choosing between _doors[0] and
                        // _doorsLegacy[0].
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {
                            // Only the exact, case-sensitive value "Unlocked" selects UnlockDoor.
                            // Any other value, including "unlocked" or an empty string, selects
                            // LockDoor. Example: "Unlocked" on firmware 1.50 gives
                            // "&format=simple&action=tdc%3AUnlockDoor&Token=" followed by
                            // _doors[0].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[0].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doors[0].token)) });
                        }
                        else
                        {
                            // Older-firmware branch with the same ReaderMode test. Any value other
                            // than exactly "Unlocked" gives LockDoor with _doorsLegacy[0].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[0].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[0].token)) });
                        }
                        // upload_url follows the command parameter, as in the FirstPersonIn
                        // actions.
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // The only device change in this case. If it throws, nothing is left
                        // behind and the next call tries again.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        // The single new entry; the ReaderMode cases create no VirtualIO
                        // companion.
                        mapping.Add(newconfig.Name, result);
                        break;
                    // Built exactly like the Active action, with the same ReaderMode rule and door
                    // index 0; the two differ only in name.
                    case "ReaderModeOnInput D0 Inactive":
                        // Same request shape as the Active case; only the name differs.
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                        newconfig.Name = "ReaderModeOnInput D0 Inactive";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {
                            // Example: ReaderMode "Locked" on firmware 2.0 gives the LockDoor
                            // command with _doors[0].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[0].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doors[0].token)) });
                        }
                        else
                        {
                            // Example: ReaderMode "Unlocked" on firmware 1.49 gives UnlockDoor
                            // with _doorsLegacy[0].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[0].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[0].token)) });
                        }
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // Creates the Inactive action and records its ID under the name set above.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add(newconfig.Name, result);
                        break;
                    // Same as the D0 actions, but for door index 1. The selected door list needs
                    // at least two entries, and parameters must contain "ReaderMode".
                    case "ReaderModeOnInput D1 Active":
                        // Door index 1 version of the Active action.
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                        newconfig.Name = "ReaderModeOnInput D1 Active";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        // Same firmware rule as above. Either list needs an entry at index 1.
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {
                            // Example: ReaderMode "Unlocked" on firmware 1.50 gives UnlockDoor
                            // with _doors[1].token. Lower-case "unlocked" gives LockDoor.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[1].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doors[1].token)) });
                        }
                        else
                        {
                            // Older-firmware branch for door index 1, with the same ReaderMode
                            // test.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[1].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[1].token)) });
                        }
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // An indexing or ReaderMode failure throws before this call, so a short
                        // door list or a missing key creates nothing for this name.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add(newconfig.Name, result);
                        break;
                    // Built exactly like "ReaderModeOnInput D1 Active"; the two differ only in
                    // name.
                    case "ReaderModeOnInput D1 Inactive":
                        // Door index 1 Inactive action, built like the Active one.
                        newconfig = new TriggerAndMacroActionService.NewActionConfiguration();
                        plist = new List<TriggerAndMacroActionService.ActionParameter>();
                        url = SSL ? string.Format("https://127.0.0.1:{0}/vapix/doorcontrol", Port) : string.Format("http://127.0.0.1:{0}/vapix/doorcontrol", Port);
                        newconfig.Parameters = new TriggerAndMacroActionService.ActionParameters();
                        newconfig.Name = "ReaderModeOnInput D1 Inactive";
                        newconfig.TemplateToken = SSL ? "com.axis.action.fixed.notification.https" : "com.axis.action.fixed.notification.http";
                        if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                        {
                            // Example: ReaderMode "Locked" on firmware 3.0 gives LockDoor with
                            // _doors[1].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doors[1].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doors[1].token)) });
                        }
                        else
                        {
                            // Example: firmware 1.0 with ReaderMode "Unlocked" gives UnlockDoor
                            // with _doorsLegacy[1].token.
                            plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "parameters", Value = ((parameters["ReaderMode"] == "Unlocked") ? string.Format("&format=simple&action=tdc%3AUnlockDoor&Token={0}", _doorsLegacy[1].token) : string.Format("&format=simple&action=tdc%3ALockDoor&Token={0}", _doorsLegacy[1].token)) });
                        }
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "upload_url", Value = url });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "message", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "login", Value = Username });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "password", Value = Password });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_host", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_port", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_login", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "proxy_password", Value = "" });
                        plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "qos", Value = "0" });
                        if (SSL) plist.Add(new TriggerAndMacroActionService.ActionParameter { Name = "validate_server_cert", Value = "0" });
                        newconfig.Parameters.Parameter = plist.ToArray();
                        // The last action the method can create.
                        result = _triggerAndMacroActionService.AddActionConfiguration(newconfig);
                        mapping.Add(newconfig.Name, result);
                        // After this break the method returns. mapping then holds the device's
                        // actions plus the one entry added here.
                        break;
                }
            }
        }
    }
}
