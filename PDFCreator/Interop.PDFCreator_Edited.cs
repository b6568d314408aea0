/*
 * Bridges COM connection-point events to .NET delegates for two events, eReady and eError. The
 * provider wraps an object cast to IConnectionPointContainer and looks up the connection point on
 * the first add. Each add creates a new sink helper, registers it with Advise, and stores the
 * returned cookie and the delegate on that helper. When the source fires, it calls eReady or
 * eError on the helper, which invokes the stored delegate if one is set. Removing the last
 * handler, or disposing, unadvises and releases the connection point so a later add starts over
 * through Init; add, remove and release all lock on the provider instance.
 */
namespace PDFCreator
{
    using System.Runtime.InteropServices;
    /// <summary>A helper class so as to hide internals that come with implementing multiple event interfaces.</summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed partial class __clsPDFCreator_SinkHelper
    {
        #region eReady
        #region Methods
        /// <summary>
        /// A helper created by add_eError holds no eReady delegate, so the null check turns this
        /// call into a no-op for it.
        /// </summary>
        public void eReady()
        {
            if (m_eReadyDelegate != null)
            {
                m_eReadyDelegate.Invoke();
            }
        }
        #endregion
        #endregion
        #region eError
        #region Methods
        public void eError()
        {
            if (m_eErrorDelegate != null)
            {
                m_eErrorDelegate.Invoke();
            }
        }
        #endregion
        #endregion
        #region Constructors
        /// <summary>
        /// Starts with cookie zero and no delegates; the provider then sets the cookie from Advise
        /// and exactly one of the two delegates.
        /// </summary>
        internal __clsPDFCreator_SinkHelper()
        {
            m_dwCookie = 0;
            m_eReadyDelegate = null;
            m_eErrorDelegate = null;
        }
        #endregion
    }
}
namespace PDFCreator
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices.ComTypes;
    using System.Runtime.InteropServices;
    using System.Threading;
    /// <summary>A helper class that handles the event management. It keeps a list of all "helper" objects that are created for each sink that is being managed.</summary>
    internal sealed partial class __clsPDFCreator_EventProvider : __clsPDFCreator_Event, IDisposable
    {
        #region Methods
        #region __clsPDFCreator_Event Members
        #region add_eReady
        #region Methods
        /// <summary>
        /// Each call advises a separate sink, so adding the same handler twice registers two
        /// helpers and the handler runs twice per event.
        /// </summary>
        public void add_eReady(__clsPDFCreator_eReadyEventHandler t)
        {
            Monitor.Enter(this);
            try
            {
                // The connection point and helper list are null until the first add, and again
                // after the last remove or a release, so Init runs lazily here.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsPDFCreator_SinkHelper m_SinkHelper = new __clsPDFCreator_SinkHelper();
                int num = 0;
                // The helper is advised before its delegate is set; an event arriving in that gap
                // reaches the null check in eReady and is dropped.
                this.m_ConnectionPoint.Advise(m_SinkHelper, out num);
                m_SinkHelper.m_dwCookie = num;
                m_SinkHelper.m_eReadyDelegate = t;
                this.m_aEventSinkHelpers.Add(m_SinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        #endregion
        #endregion
        #region remove_eReady
        #region Methods
        /// <summary>
        /// Unadvises only the first helper whose eReady delegate equals t; helpers holding only an
        /// eError delegate fail the null check and are skipped.
        /// </summary>
        public void remove_eReady(__clsPDFCreator_eReadyEventHandler t)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int num = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < num)
                    {
                        do
                        {
                            __clsPDFCreator_SinkHelper each = (__clsPDFCreator_SinkHelper)this.m_aEventSinkHelpers[i];
                            if (each.m_eReadyDelegate != null && each.m_eReadyDelegate.Equals(t))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(each.m_dwCookie);
                                // num was read before RemoveAt, so num <= 1 means the removed
                                // helper was the last one. For example, with one helper num is 1,
                                // the list becomes empty, the connection point is released and
                                // both fields are nulled so the next add calls Init.
                                if (num <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                // Stopping here matters because RemoveAt shifted the later items
                                // down and num no longer matches the list's count.
                                break;
                            }
                            i++;
                        }
                        while (i < num);
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        #endregion
        #endregion
        #region add_eError
        #region Methods
        /// <summary>
        /// Same steps as add_eReady, except the delegate goes into the eError slot, so this helper
        /// ignores eReady calls.
        /// </summary>
        public void add_eError(__clsPDFCreator_eErrorEventHandler t)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsPDFCreator_SinkHelper m_SinkHelper = new __clsPDFCreator_SinkHelper();
                int num = 0;
                this.m_ConnectionPoint.Advise(m_SinkHelper, out num);
                m_SinkHelper.m_dwCookie = num;
                m_SinkHelper.m_eErrorDelegate = t;
                this.m_aEventSinkHelpers.Add(m_SinkHelper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        #endregion
        #endregion
        #region remove_eError
        #region Methods
        /// <summary>
        /// Mirrors remove_eReady but matches on the eError delegate, so a handler added for eReady
        /// is never removed here even if it is the same object.
        /// </summary>
        public void remove_eError(__clsPDFCreator_eErrorEventHandler t)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int num = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < num)
                    {
                        do
                        {
                            __clsPDFCreator_SinkHelper each = (__clsPDFCreator_SinkHelper)this.m_aEventSinkHelpers[i];
                            if (each.m_eErrorDelegate != null && each.m_eErrorDelegate.Equals(t))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(each.m_dwCookie);
                                if (num <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i++;
                        }
                        while (i < num);
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        #endregion
        #endregion
        #endregion
        #region Init
        #region Methods
        /// <summary>
        /// Asks the container for the connection point of the event interface given by the fixed
        /// GUID bytes and starts a fresh, empty helper list; both callers hold the lock.
        /// </summary>
        private void Init()
        {
            IConnectionPoint pPoint = null;
            Guid guid;
            byte[] guidBytes = new byte[16] { 193, 164, 16, 60, 241, 48, 239, 73, 161, 18, 53, 116, 202, 199, 138, 220 };
            guid = new Guid(guidBytes);
            this.m_ConnectionPointContainer.FindConnectionPoint(ref guid, out pPoint);
            this.m_ConnectionPoint = pPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }
        #endregion
        #endregion
        #region __clsPDFCreator_EventProvider
        #region Constructors
        /// <summary>
        /// The cast throws InvalidCastException if t does not implement IConnectionPointContainer;
        /// no connection point is requested until the first add.
        /// </summary>
        public __clsPDFCreator_EventProvider(object t)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer)t;
        }
        #endregion
        #endregion
        #region IDisposable Members
        #region Dispose
        #region Methods
        public void Dispose()
        {
            // Unadvising every remaining sink and releasing the connection point happens under the
            // same lock used by add and remove.
            this.ReleaseSinks();
            GC.SuppressFinalize(this);
        }
        private void ReleaseSinks()
        {
            Monitor.Enter(this);
            try
            {
                // This guard makes a second Dispose, or one after all handlers were removed, do
                // nothing.
                if (this.m_ConnectionPoint != null)
                {
                    int num = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < num; i++)
                    {
                        __clsPDFCreator_SinkHelper each = (__clsPDFCreator_SinkHelper)this.m_aEventSinkHelpers[i];
                        this.m_ConnectionPoint.Unadvise(each.m_dwCookie);
                    }
                    // Released only after every cookie is unadvised, and the fields are nulled so
                    // a later add calls Init again.
                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                    this.m_ConnectionPoint = null;
                    this.m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        #endregion
        #endregion
        #endregion
        #endregion
    }
}
