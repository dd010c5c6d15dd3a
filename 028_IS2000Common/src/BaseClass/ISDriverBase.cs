/*
 * Base for the driver's Windows service. HandleEvent has the ISEventHandler shape and hands each
 * result key and value of an incoming message to ParseEvent. Derived services supply event-file
 * writing and the command-watcher startup.
 */
using IS2000Common;
using IS2000Common.Enums;
using System;
using System.ServiceProcess;

namespace IS2000Common.BaseClass
{
    public abstract class ISDriverBase : ServiceBase
    {
        protected void HandleEvent(Object o, ISMessageArgs messageArgs)
        {
            ISMessage request = messageArgs.message;

            // Looks up each value by its key, so every entry in results is visited once.
            foreach(string key in request.results.Keys)
            {
                ParseEvent(key, request.results[key]);
            }
        }

        protected void ParseEvent(string eventID, string msg)
        {

        }

        protected void SendToEventServer()
        {

        }

        protected abstract void WriteToEventFile(string message);

        protected abstract void StartCommandWatcher();

        protected void ResolveDllHell(object sender, ResolveEventArgs rea)
        {            
        }
    }
}
