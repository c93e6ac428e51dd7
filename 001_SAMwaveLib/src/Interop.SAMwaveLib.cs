/*
 * These declarations let managed code drive a COM object that opens, starts and stops input and
 * output wave devices by integer device ID, and let it subscribe to a playDone callback. Calls on
 * IWaveCtrl go to a WaveCtrlClass instance, which can be created through the WaveCtrl interface.
 * Subscribing to playDone goes through _IWaveCtrlEvents_EventProvider. It finds the object's
 * connection point on the first subscription and advises one _IWaveCtrlEvents_SinkHelper per
 * handler. Each sink forwards the callback's devID to its delegate. Removing the last handler
 * unadvises that sink and releases the connection point, so the next subscription starts over.
 */
namespace SAMwaveLib
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Collections;
    using System.Threading;

    /// <summary>
    /// This is a dual interface, so declaration order fixes the vtable slots and DispIds fix
    /// late-bound calls; reordering or renumbering members breaks calls into the object.
    /// </summary>
    [ComImport, TypeLibType(((short) 0x10C0)), Guid("D1638C75-DC1F-4959-B189-F5A5807FFD7D")]
    public interface IWaveCtrl
    {
        /// <summary>
        /// The int results are passed back unchanged from the COM object; nothing here interprets
        /// them.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(1)]
        int in_open([In, MarshalAs(UnmanagedType.BStr)] string filename, [In] int devID);
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int in_close([In] int devID);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(3)]
        int in_recStart([In] int devID);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(4)]
        int in_recStop([In] int devID);
        /// <summary>
        /// The argument order is the reverse of in_open: the device ID comes first and the filename
        /// second.
        /// </summary>
        [DispId(5), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int out_open([In] int devID, [In, MarshalAs(UnmanagedType.BStr)] string filename);
        [DispId(6), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int out_close([In] int devID);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(7)]
        int out_playStart([In] int devID);
        [DispId(8), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int out_playStop([In] int devID);
        /// <summary>
        /// The BSTR result is marshalled into a managed string; the argument is a wave output
        /// device ID.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(9)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string out_getCoreDeviceIdentifier([In] int waveOutDeviceId);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(10)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string in_getCoreDeviceIdentifier([In] int waveInDeviceId);
    }

    /// <summary>
    /// The extern members have no managed body; the runtime forwards each call to the COM object.
    /// ComSourceInterfaces names the outgoing interface whose events the playDone event exposes.
    /// </summary>
    [ComImport, Guid("B0C50805-F50F-449B-BC10-9269829F9F88"), ComSourceInterfaces("SAMwaveLib._IWaveCtrlEvents\0\0"), ClassInterface((short) 0), TypeLibType((short) 2)]
    public class WaveCtrlClass : IWaveCtrl, WaveCtrl, _IWaveCtrlEvents_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(1)]
        public virtual extern int in_open([In, MarshalAs(UnmanagedType.BStr)] string filename, [In] int devID);
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int in_close([In] int devID);
        [DispId(3), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int in_recStart([In] int devID);
        [DispId(4), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int in_recStop([In] int devID);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(5)]
        public virtual extern int out_open([In] int devID, [In, MarshalAs(UnmanagedType.BStr)] string filename);
        [DispId(6), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int out_close([In] int devID);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(7)]
        public virtual extern int out_playStart([In] int devID);
        [DispId(8), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int out_playStop([In] int devID);
        [DispId(9), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string out_getCoreDeviceIdentifier([In] int waveOutDeviceId);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(10)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string in_getCoreDeviceIdentifier([In] int waveInDeviceId);
        /// <summary>
        /// Adding or removing a handler here is routed by the runtime to
        /// _IWaveCtrlEvents_EventProvider.
        /// </summary>
        public virtual extern event _IWaveCtrlEvents_playDoneEventHandler playDone;
    }

    /// <summary>
    /// The CoClass attribute makes "new WaveCtrl()" create a WaveCtrlClass. The interface shares
    /// IWaveCtrl's GUID, so it is the same COM interface.
    /// </summary>
    [ComImport, CoClass(typeof(WaveCtrlClass)), Guid("D1638C75-DC1F-4959-B189-F5A5807FFD7D")]
    public interface WaveCtrl : IWaveCtrl, _IWaveCtrlEvents_Event
    {
    }

    /// <summary>
    /// ComEventInterface ties this managed event interface to the outgoing interface and to the
    /// provider class that implements subscription.
    /// </summary>
    [ComEventInterface(typeof(_IWaveCtrlEvents), typeof(_IWaveCtrlEvents_EventProvider)), TypeLibType((short) 0x10), ComVisible(false)]
    public interface _IWaveCtrlEvents_Event
    {
        event _IWaveCtrlEvents_playDoneEventHandler playDone;
    }

    /// <summary>
    /// InterfaceType 2 is IDispatch-only, so the object raises playDone through Invoke with DispId
    /// 1.
    /// </summary>
    [ComImport, TypeLibType(((short) 0x1000)), Guid("B195F376-9EAF-44FC-87E0-E20B8CAEAEB9"), InterfaceType((short) 2)]
    public interface _IWaveCtrlEvents
    {
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void playDone([In] int devID);
    }

    /// <summary>
    /// One sink is created per subscribed handler and is passed to the connection point as the
    /// callback target.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _IWaveCtrlEvents_SinkHelper : _IWaveCtrlEvents
    {
        /// <summary>
        /// This holds exactly one handler after add_playDone sets it, and remove_playDone compares
        /// against it.
        /// </summary>
        public _IWaveCtrlEvents_playDoneEventHandler m_playDoneDelegate;
        /// <summary>
        /// This is the cookie returned by Advise; Unadvise needs it to detach this sink.
        /// </summary>
        public int m_dwCookie;

        public void playDone(int devID)
        {
            // The cookie is set before the delegate, so a callback that arrives between Advise and
            // that assignment does nothing.
            if (this.m_playDoneDelegate != null)
            {
                this.m_playDoneDelegate(devID);
            }
        }

        internal _IWaveCtrlEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_playDoneDelegate = null;
        }
    }

    internal sealed class _IWaveCtrlEvents_EventProvider : _IWaveCtrlEvents_Event
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// This runs lazily under the lock on the first subscription, and again after the last
        /// removal has reset the fields.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            Guid gUID = new Guid(new byte[] { 0x76, 0xf3, 0x95, 0xb1, 0xaf, 0x9e, 0xfc, 0x44, 0x87, 0xe0, 0xe2, 0x0b, 0x8c, 0xae, 0xae, 0xb9 });
            // The connection point found for this GUID becomes the target of every later Advise
            // and Unadvise.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref gUID, out ppCP);
            this.m_ConnectionPoint = ppCP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Each call advises a separate sink, so adding the same handler twice produces two sinks
        /// and two calls per event.
        /// </summary>
        public void add_playDone(_IWaveCtrlEvents_playDoneEventHandler handler)
        {
            Monitor.Enter(this);
            try
            {
                // The connection point is null before the first subscription and after the last
                // handler is removed.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IWaveCtrlEvents_SinkHelper helper = new _IWaveCtrlEvents_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(helper, out pdwCookie);
                helper.m_dwCookie = pdwCookie;
                // Combining with a null delegate returns the handler itself, so each sink's
                // delegate equals exactly one subscribed handler.
                helper.m_playDoneDelegate = (_IWaveCtrlEvents_playDoneEventHandler) Delegate.Combine(helper.m_playDoneDelegate, handler);
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// This removes only the first sink whose delegate equals the handler, so a handler added
        /// twice must be removed twice. An unknown handler is ignored.
        /// </summary>
        public void remove_playDone(_IWaveCtrlEvents_playDoneEventHandler handler)
        {
            Monitor.Enter(this);
            try
            {
                // The list is null before any subscription and after the final removal, so removal
                // then does nothing.
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _IWaveCtrlEvents_SinkHelper helper = (_IWaveCtrlEvents_SinkHelper) this.m_aEventSinkHelpers[index];
                            if ((helper.m_playDoneDelegate != null) && helper.m_playDoneDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // count was read before RemoveAt, so count <= 1 means the list is
                                // now empty. For example, with one subscriber count is 1, and the
                                // connection point is released and reset for re-initialisation.
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                // This stops after the first match; count is no longer accurate
                                // after RemoveAt.
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        /// <summary>
        /// The cast fails unless the object implements IConnectionPointContainer. The connection
        /// point itself is not looked up until the first subscription.
        /// </summary>
        public _IWaveCtrlEvents_EventProvider(object obj)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) obj;
        }

        /// <summary>
        /// This explicit implementation routes += and -= to the locked add and remove methods.
        /// </summary>
        event _IWaveCtrlEvents_playDoneEventHandler _IWaveCtrlEvents_Event.playDone
        {
            add { this.add_playDone(value); }
            remove { this.remove_playDone(value); }
        }
    }

    /// <summary>
    /// The handler receives the device ID that the COM object passes with the playDone callback.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IWaveCtrlEvents_playDoneEventHandler([In] int devID);
}
