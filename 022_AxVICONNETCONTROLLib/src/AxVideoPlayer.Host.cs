namespace AxVICONNETCONTROLLib
{
    using System;
    using System.Drawing;
    using System.Linq;
    using System.Reflection;
    using System.Reflection.Emit;
    using System.Runtime.InteropServices.ComTypes;
    using System.Windows.Forms;

    /// <summary>
    /// Mono's AxHost hosts no ActiveX: its CreateHandle, OnHandleCreated, SetVisibleCore, GetScaledBounds, IsInputChar
    /// and OnLostFocus throw, GetOcx has no object and ConnectionPointCookie is not implemented. These members do AxHost's
    /// part for the control object (stubs/VICONNETCONTROLLib): create it with the window, attach it through
    /// AttachInterfaces and advise the event multicaster on the control's connection point; the rest is plain Control
    /// behaviour.
    /// </summary>
    public partial class AxVideoPlayer
    {
        private object control;

        public new object GetOcx()
        {
            return this.control;
        }

        protected override void CreateHandle()
        {
            if (this.control == null)
            {
                this.control = new VICONNETCONTROLLib.VideoPlayerClass();
                this.AttachInterfaces();
                // CreateSink's ConnectionPointCookie would throw here, and again from its finalizer, which ends the
                // process under Mono: the sink is made and advised as CreateSink and the cookie do on Windows.
                this.eventMulticaster = new AxVideoPlayerEventMulticaster(this);
                IConnectionPoint point;
                int sinkCookie;
                Guid events = typeof(VICONNETCONTROLLib._IVideoPlayerEvents).GUID;
                ((IConnectionPointContainer)this.control).FindConnectionPoint(ref events, out point);
                point.Advise(this.eventMulticaster, out sinkCookie);
            }
            ControlOf<Action<Control>>("CreateHandle")(this);
        }

        protected override void OnHandleCreated(EventArgs e) { ControlOf<Action<Control, EventArgs>>("OnHandleCreated")(this, e); }

        protected override void OnLostFocus(EventArgs e) { ControlOf<Action<Control, EventArgs>>("OnLostFocus")(this, e); }

        protected override void SetVisibleCore(bool value) { ControlOf<Action<Control, bool>>("SetVisibleCore")(this, value); }

        protected override bool IsInputChar(char charCode) { return ControlOf<Func<Control, char, bool>>("IsInputChar")(this, charCode); }

        protected override Rectangle GetScaledBounds(Rectangle bounds, SizeF factor, BoundsSpecified specified)
        {
            return ControlOf<Func<Control, Rectangle, SizeF, BoundsSpecified, Rectangle>>("GetScaledBounds")(this, bounds, factor, specified);
        }

        /// <summary>
        /// Control's own method of that name, called without going through AxHost's override.
        /// </summary>
        private static T ControlOf<T>(string name) where T : class
        {
            MethodInfo invoke = typeof(T).GetMethod("Invoke");
            Type[] types = Array.ConvertAll(invoke.GetParameters(), p => p.ParameterType);
            MethodInfo target = typeof(Control).GetMethod(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, types.Skip(1).ToArray(), null);
            DynamicMethod method = new DynamicMethod(name, invoke.ReturnType, types, typeof(AxVideoPlayer), true);
            ILGenerator il = method.GetILGenerator();
            for (short i = 0; i < types.Length; i++)
            {
                il.Emit(OpCodes.Ldarg, i);
            }
            il.Emit(OpCodes.Call, target);
            il.Emit(OpCodes.Ret);
            return method.CreateDelegate(typeof(T)) as T;
        }
    }
}
