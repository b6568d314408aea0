/*
 * Declares the COM update and tools interfaces and the method part of clsPDFCreatorClass, whose
 * properties and events are declared in the matching partial part. Every member is extern with
 * InternalCall, so each call goes through the runtime's COM interop to the imported object, with
 * strings crossing as BSTR and object values as VARIANT. COM properties that take arguments appear
 * as get_ and set_ methods marked SpecialName that share one DispId, and in each setter the value
 * to store is the last parameter. Optional arguments are recorded either through OptionalAttribute
 * with DefaultParameterValueAttribute or as C# default values. The class attributes name its event
 * source interface in a null-separated list, and ClassInterfaceType.None means no class interface
 * is generated.
 */
namespace PDFCreator {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Update-check interface; its single method takes all of its arguments by reference and
    /// returns nothing.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("64BE36A4-84A6-49D5-B043-5C874373612A")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface _clsUpdate {
        
        /// <summary>
        /// All three parameters are ref and marked In and Out, so values written by the callee come
        /// back in the caller's variables. The recorded defaults are false for
        /// ShowMessageNoNewUpdates, true for ShowErrorMessage and 10000 for TimeOutInMs.
        /// </summary>
        [DispIdAttribute(1610809344)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void CheckForUpdates(
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute(false)]
                        [Out()]
                        ref bool ShowMessageNoNewUpdates, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute(true)]
                        [Out()]
                        ref bool ShowErrorMessage, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute(10000)]
                        [Out()]
                        ref int TimeOutInMs);
    }
    
    /// <summary>
    /// Dialog helper interface; both methods return an int and hand a value back through their
    /// first parameter, a by-reference VARIANT.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("455F0A69-4AB0-4E47-81F4-EE56A559C765")]
    [TypeLibTypeAttribute(((short)(4304)))]
    public interface _clsTools {
        
        /// <summary>
        /// files is a by-reference VARIANT (UnmanagedType.Struct on object), so the callee may
        /// store a string, an array or any other VARIANT there. The other arguments go in by value,
        /// with defaults of "" for InitFilename, InitDir and DialogTitle, "*.*" for
        /// DefaultFileExtension, 0 for hwnd and 1 for FilterIndex; Filter and Flags are optional
        /// with no recorded default.
        /// </summary>
        [DispIdAttribute(1610809344)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        int cOpenFileDialog(
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.Struct)]
                        [Out()]
                        ref object files, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string InitFilename, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string Filter, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("*.*")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string DefaultFileExtension, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string InitDir, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string DialogTitle, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        int Flags, 
                        [InAttribute()]
                        int hwnd = 0, 
                        [InAttribute()]
                        int FilterIndex = 1);
        
        /// <summary>
        /// Takes the same arguments as cOpenFileDialog with the same defaults, but here every one
        /// is a ref In/Out parameter, so changes the callee makes to InitFilename, Filter, Flags
        /// and the rest reach the caller.
        /// </summary>
        [DispIdAttribute(1610809345)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        int cSaveFileDialog(
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.Struct)]
                        [Out()]
                        ref object filename, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        [Out()]
                        ref string InitFilename, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        [Out()]
                        ref string Filter, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("*.*")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        [Out()]
                        ref string DefaultFileExtension, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        [Out()]
                        ref string InitDir, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute("")]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        [Out()]
                        ref string DialogTitle, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [Out()]
                        ref int Flags, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute(0)]
                        [Out()]
                        ref int hwnd, 
                        [InAttribute()]
                        [OptionalAttribute()]
                        [DefaultParameterValueAttribute(1)]
                        [Out()]
                        ref int FilterIndex);
    }
    
    [ComImportAttribute()]
    [GuidAttribute("40108C54-9352-46C9-822C-027727352F00")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(((short)(2)))]
    [ComSourceInterfacesAttribute("PDFCreator.__clsPDFCreator\0\0")]
    public partial class clsPDFCreatorClass : _clsPDFCreator, clsPDFCreator, __clsPDFCreator_Event {
        
        /// <summary>
        /// Matches _clsPDFCreator.cErrorClear in name, signature and DispId, so it is the
        /// implementation used through either type.
        /// </summary>
        [DispIdAttribute(1610809412)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cErrorClear();
        
        /// <summary>
        /// Getter of a parameterized COM property, marked as an accessor by SpecialName and the
        /// get_ prefix; WithBeta defaults to true. No setter is declared, so the property is
        /// read-only.
        /// </summary>
        [DispIdAttribute(1745027131)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string get_cProgramRelease([InAttribute()] bool WithBeta = true);
        
        /// <summary>
        /// Indexed property read by option name. The result is a VARIANT, so callers receive an
        /// object and must cast it to the type they expect.
        /// </summary>
        [DispIdAttribute(1745027124)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.Struct)]
        public virtual extern object get_cOption([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName);
        
        /// <summary>
        /// Setter paired with get_cOption through the shared DispId. The new value p1 comes after
        /// the key and may be any value that fits in a VARIANT.
        /// </summary>
        [DispIdAttribute(1745027124)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        public virtual extern void set_cOption([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object p1);
        
        /// <summary>
        /// Works like cOption, but is keyed first by profile name and then by property name.
        /// </summary>
        [DispIdAttribute(1745027123)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.Struct)]
        public virtual extern object get_cOptionProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName);
        
        /// <summary>
        /// The value p2 comes after both keys, so argument order is profile, property, value.
        /// </summary>
        [DispIdAttribute(1745027123)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        public virtual extern void set_cOptionProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object p2);
        
        /// <summary>
        /// Reads a profile's whole options object as a COM interface, rather than single VARIANT
        /// values.
        /// </summary>
        [DispIdAttribute(1745027121)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern clsPDFCreatorOptions get_cOptionsProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName);
        
        /// <summary>
        /// Replaces the options object of ProfileName; it is paired with get_cOptionsProfile
        /// through the shared DispId.
        /// </summary>
        [DispIdAttribute(1745027121)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        public virtual extern void set_cOptionsProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.Interface)] clsPDFCreatorOptions p1);
        
        /// <summary>
        /// Read-only indexed value keyed by property name; only a getter is declared.
        /// </summary>
        [DispIdAttribute(1745027120)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.Struct)]
        public virtual extern object get_cStandardOption([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName);
        
        /// <summary>
        /// Takes a file name and a property name and returns the value as a string.
        /// </summary>
        [DispIdAttribute(1745027118)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string get_cPostscriptInfo([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PostscriptFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName);
        
        /// <summary>
        /// Returns clsPDFCreatorInfoSpoolFile, which declares no members, so the result can only be
        /// held or passed on through that type.
        /// </summary>
        [DispIdAttribute(1745027117)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern clsPDFCreatorInfoSpoolFile get_cPrintjobInfos([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PrintjobFilename);
        
        /// <summary>
        /// String-valued lookup keyed by job file name and property name.
        /// </summary>
        [DispIdAttribute(1745027116)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string get_cPrintjobInfo([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PrintjobFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string PropertyName);
        
        /// <summary>
        /// Identifies the job by an int number, as the job-moving methods below do.
        /// </summary>
        [DispIdAttribute(1745027114)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string get_cPrintjobFilename([InAttribute()] int JobNumber);
        
        /// <summary>
        /// Adds a job by file name; the delete and move methods that follow identify jobs by number
        /// instead.
        /// </summary>
        [DispIdAttribute(1610809413)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cAddPrintjob([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename);
        
        /// <summary>
        /// Each of these job methods takes one int JobNumber and returns nothing; a failing HRESULT
        /// from the COM call surfaces as an exception.
        /// </summary>
        [DispIdAttribute(1610809414)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cDeletePrintjob([InAttribute()] int JobNumber);
        
        [DispIdAttribute(1610809415)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cMovePrintjobBottom([InAttribute()] int JobNumber);
        
        [DispIdAttribute(1610809416)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cMovePrintjobTop([InAttribute()] int JobNumber);
        
        [DispIdAttribute(1610809417)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cMovePrintjobUp([InAttribute()] int JobNumber);
        
        [DispIdAttribute(1610809418)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cMovePrintjobDown([InAttribute()] int JobNumber);
        
        /// <summary>
        /// Same DispId as _clsPDFCreator.cClose and returns a bool, so it implements that member.
        /// </summary>
        [DispIdAttribute(1610809419)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cClose();
        
        /// <summary>
        /// Params is optional with no recorded default and ForceInitialize defaults to false, so
        /// both arguments can be omitted; this implements _clsPDFCreator.cStart.
        /// </summary>
        [DispIdAttribute(1610809420)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cStart(
                        [InAttribute()]
                        [OptionalAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string Params, 
                        [InAttribute()]
                        bool ForceInitialize = false);
        
        [DispIdAttribute(1610809421)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cClearCache();
        
        [DispIdAttribute(1610809422)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cClearLogfile();
        
        /// <summary>
        /// Takes input and output file names; unlike cConvertFile, it has no SubFormat argument.
        /// </summary>
        [DispIdAttribute(1610809423)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cConvertPostscriptfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string InputFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string OutputFilename);
        
        /// <summary>
        /// SubFormat defaults to an empty string; this implements _clsPDFCreator.cConvertFile with
        /// the same DispId.
        /// </summary>
        [DispIdAttribute(1610809424)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cConvertFile(
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string InputFilename, 
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string OutputFilename, 
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string SubFormat = "");
        
        [DispIdAttribute(1610809425)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cTestEvent([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string EventName);
        
        /// <summary>
        /// Both dialog methods take one bool argument and return nothing.
        /// </summary>
        [DispIdAttribute(1610809426)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cShowLogfileDialog([InAttribute()] bool value);
        
        [DispIdAttribute(1610809427)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cShowOptionsDialog([InAttribute()] bool value);
        
        /// <summary>
        /// Takes the output file name and the recipients, each as a single string.
        /// </summary>
        [DispIdAttribute(1610809428)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cSendMail([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string OutputFilename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Recipients);
        
        /// <summary>
        /// Returns a bool for the given file name.
        /// </summary>
        [DispIdAttribute(1610809429)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cIsPrintable([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename);
        
        [DispIdAttribute(1610809430)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cCombineAll();
        
        /// <summary>
        /// Returns the memberless VBA.Collection interface, the same type returned by
        /// cGetProfileNames and cGetPrinterProfiles.
        /// </summary>
        [DispIdAttribute(1610809431)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern global::VBA.Collection cGetPDFCreatorPrinters();
        
        [DispIdAttribute(1610809432)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string cGetLogfile();
        
        /// <summary>
        /// Writes one string to the log; cGetLogfile returns the log as one string, and
        /// cClearLogfile takes no arguments.
        /// </summary>
        [DispIdAttribute(1610809433)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cWriteToLogfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string LogStr);
        
        /// <summary>
        /// Implements _clsPDFCreator.cPrintFile with the same DispId.
        /// </summary>
        [DispIdAttribute(1610809434)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cPrintFile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename);
        
        /// <summary>
        /// TimeBetweenLoadAndPrint defaults to 0 when omitted.
        /// </summary>
        [DispIdAttribute(1610809435)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cPrintURL(
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string URL, 
                        [InAttribute()]
                        int TimeBetweenLoadAndPrint = 0);
        
        [DispIdAttribute(1610809436)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cPrintPDFCreatorTestpage();
        
        /// <summary>
        /// Printername is optional with no recorded default.
        /// </summary>
        [DispIdAttribute(1610809437)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cPrintPrinterTestpage([InAttribute()] [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername);
        
        /// <summary>
        /// ProfileName defaults to an empty string; the options come back as an interface pointer.
        /// </summary>
        [DispIdAttribute(1610809438)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern clsPDFCreatorOptions cReadOptions([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName = "");
        
        /// <summary>
        /// Options1 is an optional VARIANT placed before ProfileName, so a caller that skips it but
        /// names a profile must pass ProfileName as a named argument.
        /// </summary>
        [DispIdAttribute(1610809439)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cSaveOptions(
                        [InAttribute()]
                        [OptionalAttribute()]
                        [MarshalAsAttribute(UnmanagedType.Struct)]
                        object Options1, 
                        [InAttribute()]
                        [MarshalAsAttribute(UnmanagedType.BStr)]
                        string ProfileName = "");
        
        /// <summary>
        /// File-based counterparts: reading returns an options object for the given INI file name,
        /// and saving takes the file name first and the optional options VARIANT second.
        /// </summary>
        [DispIdAttribute(1610809440)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern clsPDFCreatorOptions cReadOptionsFromFile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string INIFilename);
        
        [DispIdAttribute(1610809441)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void cSaveOptionsToFile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string INIFilename, [InAttribute()] [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object Options1);
        
        /// <summary>
        /// Arguments is passed by ref and marked In and Out, so the callee may change the array or
        /// replace it, and the caller's variable then refers to the result; the method also returns
        /// a bool.
        /// </summary>
        [DispIdAttribute(1610809442)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cGhostscriptRun([InAttribute()] [OutAttribute()] ref System.Array Arguments);
        
        /// <summary>
        /// Indexed property keyed by printer name: get and set share DispId 1745027172, and in the
        /// setter the new profile string p1 comes last.
        /// </summary>
        [DispIdAttribute(1745027172)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        [return: MarshalAsAttribute(UnmanagedType.BStr)]
        public virtual extern string get_cPrinterProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername);
        
        [DispIdAttribute(1745027172)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialNameAttribute()]
        public virtual extern void set_cPrinterProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string p1);
        
        /// <summary>
        /// Takes no arguments and returns a bool.
        /// </summary>
        [DispIdAttribute(1610809447)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cIsAdministrator();
        
        /// <summary>
        /// The printer management calls take the printer name as a BSTR and return a bool;
        /// cAddPDFCreatorPrinter also takes a ProfileName that defaults to an empty string.
        /// </summary>
        [DispIdAttribute(1610809448)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cPrinterIsInstalled([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername);
        
        [DispIdAttribute(1610809449)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cAddPDFCreatorPrinter([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName = "");
        
        /// <summary>
        /// The profile calls each take one or two profile names and return a bool; cAddProfile's
        /// Options1 is an optional interface argument.
        /// </summary>
        [DispIdAttribute(1610809450)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cProfileExists([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName);
        
        [DispIdAttribute(1610809451)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cDeletePDFCreatorPrinter([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string Printername);
        
        /// <summary>
        /// Returns the memberless VBA.Collection interface.
        /// </summary>
        [DispIdAttribute(1610809452)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern global::VBA.Collection cGetProfileNames();
        
        [DispIdAttribute(1610809453)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cAddProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName, [InAttribute()] [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.Interface)] clsPDFCreatorOptions Options1);
        
        /// <summary>
        /// The old name comes first and the new name second.
        /// </summary>
        [DispIdAttribute(1610809454)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cRenameProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string OldProfileName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string NewProfileName);
        
        [DispIdAttribute(1610809455)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool cDeleteProfile([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string ProfileName);
        
        [DispIdAttribute(1610809456)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAsAttribute(UnmanagedType.Interface)]
        public virtual extern global::VBA.Collection cGetPrinterProfiles();
    }
}
