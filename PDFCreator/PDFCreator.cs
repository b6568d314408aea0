/*
 * Declares managed wrappers for two creatable COM classes: one shows open and save file dialogs,
 * the other checks for updates. Each class is marked ComImport, so creating it creates the COM
 * object registered under its Guid. Its extern InternalCall methods have no managed body and
 * forward each call to that object through the listed interfaces.
 */
namespace PDFCreator
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [Guid("D6D77F03-2FEF-4CDE-AF55-B9C332E25334"), ClassInterface(ClassInterfaceType.None), ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class clsToolsClass : _clsTools, clsTools
    {
        /// <summary>
        /// files crosses as a VARIANT in both directions, so the callee can replace it. Only Filter
        /// and Flags lack declared defaults; hwnd and FilterIndex use C# defaults of 0 and 1.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60020000)]
        public virtual extern int cOpenFileDialog([In, Out, MarshalAs(UnmanagedType.Struct)] ref object files, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string InitFilename, [In, Optional, MarshalAs(UnmanagedType.BStr)] string Filter, [In, Optional, DefaultParameterValue("*.*"), MarshalAs(UnmanagedType.BStr)] string DefaultFileExtension, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string InitDir, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string DialogTitle, [In, Optional] int Flags, [In] int hwnd = 0, [In] int FilterIndex = 1);
        /// <summary>
        /// Every parameter is passed by ref with In and Out, so the COM object may overwrite any
        /// argument, including InitDir or Flags, not only filename.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60020001)]
        public virtual extern int cSaveFileDialog([In, Out, MarshalAs(UnmanagedType.Struct)] ref object filename, [In, Out, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] ref string InitFilename, [Out, MarshalAs(UnmanagedType.BStr), Optional, In] ref string Filter, [Out, MarshalAs(UnmanagedType.BStr), Optional, In, DefaultParameterValue("*.*")] ref string DefaultFileExtension, [Out, MarshalAs(UnmanagedType.BStr), Optional, In, DefaultParameterValue("")] ref string InitDir, [In, Out, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] ref string DialogTitle, [Out, Optional, In] ref int Flags, [Optional, Out, In, DefaultParameterValue(0)] ref int hwnd, [In, Optional, DefaultParameterValue(1), Out] ref int FilterIndex);
    }

    [Guid("974B0D5C-F3AF-41BD-BBAA-827B9CD57CA4"), ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None)]
    public class clsUpdateClass : _clsUpdate, clsUpdate
    {
        /// <summary>
        /// The timeout defaults to 0x2710, which is 10000 milliseconds. All three arguments are
        /// ref, so the callee may change them.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60020000)]
        public virtual extern void CheckForUpdates([In, Out, Optional, DefaultParameterValue(false)] ref bool ShowMessageNoNewUpdates, [Out, Optional, In, DefaultParameterValue(true)] ref bool ShowErrorMessage, [Out, Optional, In, DefaultParameterValue(0x2710)] ref int TimeOutInMs);
    }
}
