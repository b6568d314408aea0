/*
 * Connects the PDFCreator object's COM connection-point events to .NET delegates, and declares the
 * spool-info reading interface with its COM class. __clsPDFCreator_EventProvider is built around
 * the object's IConnectionPointContainer. The first add_ call looks up the connection point and
 * starts a sink list, and every later subscription gets its own __clsPDFCreator_SinkHelper,
 * registered with Advise, whose cookie is kept. Removing the last helper, or calling Dispose,
 * unadvises and releases the connection point, so a later add starts over from Init. All add,
 * remove and Dispose work is serialized by locking on the provider instance.
 */
namespace PDFCreator {
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System;
    
    
    /// <summary>
    /// Imported interface with no method bodies; calls are passed by the runtime's COM interop to
    /// the underlying object.
    /// </summary>
    [ComImportAttribute()]
    [TypeLibTypeAttribute(((short)(4304)))]
    [GuidAttribute("4ECBD5D4-5515-44B7-8443-8E0178F7D2E1")]
    public interface _clsInfoSpoolFile {
        
        [DispIdAttribute(1610809346)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool ReadInfoFile([InAttribute()] [MarshalAs(UnmanagedType.BStr)] string InfoFileName);
    }
    
    [ComImportAttribute()]
    [GuidAttribute("88007DED-D610-4687-A79C-F6F02600A101")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(((short)(2)))]
    public class clsInfoSpoolFileClass : _clsInfoSpoolFile, clsInfoSpoolFile {
        
        /// <summary>
        /// Implements ReadInfoFile for both interfaces the class lists; the result crosses as a COM
        /// VARIANT_BOOL and comes back as bool.
        /// </summary>
        [DispIdAttribute(1610809346)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.VariantBool)]
        public virtual extern bool ReadInfoFile([InAttribute()] [MarshalAs(UnmanagedType.BStr)] string InfoFileName);
    }
    
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    public sealed partial class __clsPDFCreator_SinkHelper {
        
        /// <summary>
        /// Sink entry point for the ready event. The null check matters because add_eReady advises
        /// the helper before it assigns the delegate, and helpers created by add_eError never get a
        /// ready delegate at all.
        /// </summary>
        public void eReady() {
            if ((m_eReadyDelegate != null)) {
                m_eReadyDelegate();
            }
        }
        
        /// <summary>
        /// Same pattern for the error event; ready-only helpers have a null error delegate and do
        /// nothing here.
        /// </summary>
        public void eError() {
            if ((m_eErrorDelegate != null)) {
                m_eErrorDelegate();
            }
        }
        
        /// <summary>
        /// Internal, so the provider in this assembly creates the helpers; cookie 0 and two null
        /// delegates mark a helper that is not yet advised.
        /// </summary>
        internal __clsPDFCreator_SinkHelper() {
            m_dwCookie = 0;
            m_eReadyDelegate = null;
            m_eErrorDelegate = null;
        }
    }
    
    internal sealed partial class __clsPDFCreator_EventProvider : __clsPDFCreator_Event, IDisposable {
        
        /// <summary>
        /// Looks up the connection point for the event interface whose GUID is given as raw bytes,
        /// and starts an empty sink list. The add methods call it lazily whenever m_ConnectionPoint
        /// is null, which includes after the last sink was removed or Dispose ran.
        /// </summary>
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint cp;
            System.Guid g = new System.Guid(new byte[] {
                        70,
                        243,
                        132,
                        59,
                        116,
                        162,
                        65,
                        67,
                        148,
                        47,
                        54,
                        122,
                        94,
                        75,
                        109,
                        245});
            m_ConnectionPointContainer.FindConnectionPoint(ref g, out cp);
            this.m_ConnectionPoint = ((System.Runtime.InteropServices.ComTypes.IConnectionPoint)(cp));
            // A new list replaces any old one, which is why Init runs only while the connection
            // point is null.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Each call advises a separate helper, even for a handler that is already subscribed, so
        /// adding the same delegate twice gives two sinks, and each needs its own removal. The
        /// cookie is stored so that remove_eReady or Dispose can unadvise exactly this helper.
        /// </summary>
        public void add_eReady(__clsPDFCreator_eReadyEventHandler handler) {
            lock(this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                __clsPDFCreator_SinkHelper helper = new __clsPDFCreator_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(helper, out cookie);
                helper.m_dwCookie = cookie;
                helper.m_eReadyDelegate = handler;
                m_aEventSinkHelpers.Add(helper);
            }
        }
        
        /// <summary>
        /// Removes only the first helper whose ready delegate equals handler, with equality meaning
        /// the same target and method. Error helpers are skipped because their ready delegate is
        /// null. An unknown handler, or a call made before any add, changes nothing.
        /// </summary>
        public void remove_eReady(__clsPDFCreator_eReadyEventHandler handler) {
            lock(this) {
                if ((m_aEventSinkHelpers != null)) {
                    int i = 0;
                    int count = m_aEventSinkHelpers.Count;
                    while ((i < count)) {
                        __clsPDFCreator_SinkHelper helper = ((__clsPDFCreator_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((helper.m_eReadyDelegate != null) 
                                    && helper.m_eReadyDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // count is the list size before RemoveAt, so 1 means the list is now
                            // empty. For example, with one subscriber: count is 1, the helper is
                            // removed, the connection point is released, and both fields are
                            // nulled so the next add runs Init again.
                            if ((count == 1)) {
                                // This is the last event sink, release the connection point
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Leaving the loop here is required: after RemoveAt the indexes shift
                            // and count is stale.
                            break;
                        }
                        i = (i + 1);
                    }
                }
            }
        }
        
        /// <summary>
        /// Same steps as add_eReady, but the handler goes into the error slot, so ready and error
        /// helpers share one list and one connection point.
        /// </summary>
        public void add_eError(__clsPDFCreator_eErrorEventHandler handler) {
            lock(this) {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                __clsPDFCreator_SinkHelper helper = new __clsPDFCreator_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(helper, out cookie);
                helper.m_dwCookie = cookie;
                helper.m_eErrorDelegate = handler;
                m_aEventSinkHelpers.Add(helper);
            }
        }
        
        /// <summary>
        /// Mirror of remove_eReady that matches only m_eErrorDelegate; removing the last helper of
        /// either kind releases the shared connection point.
        /// </summary>
        public void remove_eError(__clsPDFCreator_eErrorEventHandler handler) {
            lock(this) {
                if ((m_aEventSinkHelpers != null)) {
                    int i = 0;
                    int count = m_aEventSinkHelpers.Count;
                    while ((i < count)) {
                        __clsPDFCreator_SinkHelper helper = ((__clsPDFCreator_SinkHelper)(m_aEventSinkHelpers[i]));
                        if (((helper.m_eErrorDelegate != null) 
                                    && helper.m_eErrorDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            if ((count == 1)) {
                                // This is the last event sink, release the connection point
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                        i = (i + 1);
                    }
                }
            }
        }
        
        /// <summary>
        /// Only stores the container. The cast throws InvalidCastException when rcw does not expose
        /// IConnectionPointContainer, and no connection is made until the first add.
        /// </summary>
        public __clsPDFCreator_EventProvider(object rcw) {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(rcw));
        }
        
        /// <summary>
        /// Unadvises every helper by its cookie and then releases the connection point. When no
        /// handler was ever added, or all were removed, it only suppresses finalization. An add
        /// after Dispose still works, because the container is kept and Init runs again.
        /// </summary>
        public void Dispose() {
            lock(this) {
                if ((m_ConnectionPoint != null)) {
                    int i = 0;
                    int count = m_aEventSinkHelpers.Count;
                    while ((i < count)) {
                        __clsPDFCreator_SinkHelper helper = ((__clsPDFCreator_SinkHelper)(m_aEventSinkHelpers[i]));
                        m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                        i = (i + 1);
                    }
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            System.GC.SuppressFinalize(this);
        }
    }
}
