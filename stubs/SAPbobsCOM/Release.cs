// Stand-in of releasing the host's COM objects, for the add-on: it calls Runtime.InteropServices.Marshal.ReleaseComObject
// (through its project's import of System) on the DI/UI API objects, which here are plain .NET objects, not COM
// objects, so that Mono's Marshal.ReleaseComObject would throw ArgumentException. In Visual Basic this namespace is
// found before the imported System.Runtime.InteropServices: a real COM object still goes to the framework; for a
// stand-in object there is no COM reference to release (0 references left, as after the host's last release).
// IsComObject is passed on as it is, for callers that test before releasing.
namespace Runtime.InteropServices
{
    public static class Marshal
    {
        public static int ReleaseComObject(object o)
        {
            if (o != null && System.Runtime.InteropServices.Marshal.IsComObject(o)) return System.Runtime.InteropServices.Marshal.ReleaseComObject(o);
            if (o == null) throw new System.ArgumentException("Value cannot be null.", "o");
            return 0;
        }

        public static int FinalReleaseComObject(object o) { return ReleaseComObject(o); }

        public static bool IsComObject(object o) { return System.Runtime.InteropServices.Marshal.IsComObject(o); }
    }
}
