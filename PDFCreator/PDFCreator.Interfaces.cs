// The interfaces, delegates and members of the PDFCreator interop that the classes beside this
// file (clsPDFCreatorClass, clsToolsClass, clsUpdateClass, clsInfoSpoolFileClass and the event
// plumbing) and PDFTools name. There is no COM here: the CoClass of clsPDFCreator is the printer
// stand-in (stubs/PDFCreator), so `New clsPDFCreator` creates it.
namespace PDFCreator {
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;


    /// <summary>
    /// Method and property interface of the PDFCreator object. Every member has no body and is
    /// routed by COM interop, and clsPDFCreatorClass declares members with the same DispIds that
    /// implement it.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("E31FFF20-8D4B-4A61-9485-B2D4F0ECB28E")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface _clsPDFCreator {

        [DispIdAttribute(1610809412)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void cErrorClear();

        [DispIdAttribute(1610809419)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool cClose();

        /// <summary>
        /// Params is optional with no recorded default value, while ForceInitialize defaults to
        /// false.
        /// </summary>
        [DispIdAttribute(1610809420)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool cStart([InAttribute()] [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Params, [InAttribute()] bool ForceInitialize = false);

        [DispIdAttribute(1610809421)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void cClearCache();

        /// <summary>
        /// When SubFormat is omitted, it defaults to an empty string.
        /// </summary>
        [DispIdAttribute(1610809424)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void cConvertFile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string InputFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string OutputFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string SubFormat = "");

        [DispIdAttribute(1610809434)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void cPrintFile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename);

        /// <summary>
        /// Read-only: there is no setter, and the error object is returned as a COM interface
        /// pointer.
        /// </summary>
        [DispIdAttribute(1745027100)]
        clsPDFCreatorError cError {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Getter and setter share one DispId, as COM property accessors do; the options object
        /// crosses as an interface pointer in both directions.
        /// </summary>
        [DispIdAttribute(1745027101)]
        clsPDFCreatorOptions cOptions {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.Interface)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: MarshalAsAttribute(UnmanagedType.Interface)]
            set;
        }

        [DispIdAttribute(1745027102)]
        bool cPrinterStop {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            set;
        }

        /// <summary>
        /// The printer name crosses as a BSTR both when read and when written.
        /// </summary>
        [DispIdAttribute(1745027103)]
        string cDefaultPrinter {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.BStr)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: MarshalAsAttribute(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Read-only count; no setter is declared.
        /// </summary>
        [DispIdAttribute(1745027104)]
        int cCountOfPrintjobs {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            get;
        }
    }

    /// <summary>
    /// Shares its GUID with _clsPDFCreator and also extends the event interface, so a single
    /// reference of this type offers both the calls and the eReady and eError events.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("E31FFF20-8D4B-4A61-9485-B2D4F0ECB28E")]
    [CoClassAttribute(typeof(PDFCreatorPrinter))]
    public interface clsPDFCreator : _clsPDFCreator, __clsPDFCreator_Event {
    }

    /// <summary>
    /// Both delegates take no arguments and return nothing, matching the parameterless eReady and
    /// eError methods of __clsPDFCreator_SinkHelper.
    /// </summary>
    public delegate void __clsPDFCreator_eReadyEventHandler();

    public delegate void __clsPDFCreator_eErrorEventHandler();

    /// <summary>
    /// Hidden from COM; it lets .NET code subscribe to eReady and eError.
    /// __clsPDFCreator_EventProvider implements it by turning each add and remove into
    /// connection-point Advise and Unadvise calls.
    /// </summary>
    [ComVisibleAttribute(false)]
    [TypeLibTypeAttribute(((short)(16)))]
    public interface __clsPDFCreator_Event {

        event __clsPDFCreator_eReadyEventHandler eReady;

        event __clsPDFCreator_eErrorEventHandler eError;
    }

    /// <summary>
    /// Autosave settings carried together as one object. The Use settings and AutosaveFormat are
    /// typed int rather than bool or enum, so callers pass plain numbers.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("A512AF1A-E2BE-4C4A-9F41-8F688C777DA6")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface clsPDFCreatorOptions {

        [DispIdAttribute(1745027200)]
        int UseAutosave { get; set; }

        [DispIdAttribute(1745027201)]
        int UseAutosaveDirectory { get; set; }

        [DispIdAttribute(1745027202)]
        string AutosaveDirectory { [return: MarshalAsAttribute(UnmanagedType.BStr)] get; [param: MarshalAsAttribute(UnmanagedType.BStr)] set; }

        [DispIdAttribute(1745027203)]
        string AutosaveFilename { [return: MarshalAsAttribute(UnmanagedType.BStr)] get; [param: MarshalAsAttribute(UnmanagedType.BStr)] set; }

        [DispIdAttribute(1745027204)]
        int AutosaveFormat { get; set; }
    }

    /// <summary>
    /// Read-only error state: a numeric code plus a descriptive string.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("FAB3DF1B-1EEE-4952-B71E-ED43EED2EC90")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface clsPDFCreatorError {

        [DispIdAttribute(1745027300)]
        int Number { get; }

        [DispIdAttribute(1745027301)]
        string Description { [return: MarshalAsAttribute(UnmanagedType.BStr)] get; }
    }

    /// <summary>
    /// Declares no members, so through this type alone a caller can only hold the value or pass it
    /// on.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("2F1E63F3-AA55-4B37-AFD8-05244A8ECDF8")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface clsPDFCreatorInfoSpoolFile {
    }

    /// <summary>
    /// clsTools, clsUpdate and clsInfoSpoolFile each reuse the GUID of the underscore interface
    /// they extend and add no members, so either name refers to the same COM interface.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("455F0A69-4AB0-4E47-81F4-EE56A559C765")]
    public interface clsTools : _clsTools {
    }

    [ComImportAttribute()]
    [GuidAttribute("64BE36A4-84A6-49D5-B043-5C874373612A")]
    public interface clsUpdate : _clsUpdate {
    }

    [ComImportAttribute()]
    [GuidAttribute("4ECBD5D4-5515-44B7-8443-8E0178F7D2E1")]
    public interface clsInfoSpoolFile : _clsInfoSpoolFile {
    }

    public partial class clsPDFCreatorClass {

        /// <summary>
        /// This part of the partial class holds the property accessors and events that implement
        /// _clsPDFCreator and __clsPDFCreator_Event. Their DispIds equal those in the interface, so
        /// calls through either type reach the same COM member.
        /// </summary>
        [DispIdAttribute(1745027100)]
        public virtual extern clsPDFCreatorError cError {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.Interface)]
            get;
        }

        [DispIdAttribute(1745027101)]
        public virtual extern clsPDFCreatorOptions cOptions {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.Interface)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: MarshalAsAttribute(UnmanagedType.Interface)]
            set;
        }

        [DispIdAttribute(1745027102)]
        public virtual extern bool cPrinterStop {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            set;
        }

        [DispIdAttribute(1745027103)]
        public virtual extern string cDefaultPrinter {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAsAttribute(UnmanagedType.BStr)]
            get;
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: MarshalAsAttribute(UnmanagedType.BStr)]
            set;
        }

        [DispIdAttribute(1745027104)]
        public virtual extern int cCountOfPrintjobs {
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            get;
        }

        /// <summary>
        /// Extern events with no accessor bodies here; the runtime supplies them for this imported
        /// class.
        /// </summary>
        public virtual extern event __clsPDFCreator_eReadyEventHandler eReady;

        public virtual extern event __clsPDFCreator_eErrorEventHandler eError;
    }

    public sealed partial class __clsPDFCreator_SinkHelper {

        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise, which the provider passes to Unadvise; it
        /// stays 0 until the helper is advised.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// The add methods set exactly one of these two delegate fields per helper and leave the
        /// other null; that null is how remove_eReady and remove_eError tell the helpers apart.
        /// </summary>
        public __clsPDFCreator_eReadyEventHandler m_eReadyDelegate;

        public __clsPDFCreator_eErrorEventHandler m_eErrorDelegate;
    }

    internal sealed partial class __clsPDFCreator_EventProvider {

        /// <summary>
        /// Set once in the constructor and kept for the provider's lifetime, so Init can find the
        /// connection point again after it has been released.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;

        /// <summary>
        /// Null before the first add and after the last remove or Dispose; otherwise it holds every
        /// advised helper in subscription order.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;

        /// <summary>
        /// Null means not connected: the add methods call Init when they find it null, and Dispose
        /// then skips all unadvising.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Explicit implementations that forward to the add_ and remove_ methods, so each +=
        /// advises its own helper and each -= unadvises one.
        /// </summary>
        event __clsPDFCreator_eReadyEventHandler __clsPDFCreator_Event.eReady {
            add { add_eReady(value); }
            remove { remove_eReady(value); }
        }

        event __clsPDFCreator_eErrorEventHandler __clsPDFCreator_Event.eError {
            add { add_eError(value); }
            remove { remove_eError(value); }
        }
    }
}

namespace VBA {
    using System.Runtime.InteropServices;


    /// <summary>
    /// Empty interface that types the collection results of cGetPDFCreatorPrinters,
    /// cGetProfileNames and cGetPrinterProfiles; it declares no members, so callers cannot
    /// enumerate through this type alone.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("36970067-9473-40E1-B204-6760684B6255")]
    public interface Collection {
    }
}
