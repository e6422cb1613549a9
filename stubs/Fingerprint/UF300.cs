// Stand-in for uf300.dll, the reader's native library, which can't be had here: only the functions
// that 004_WELVAVEXSeguridad declares (TSegHuellaDigital.vb). No reader is attached to this machine:
// enrolling and capturing fail and no template is ever verified.

using System;

namespace Fingerprint
{
    public static class UF300
    {
        // The code capture and enrolment return: no reader.
        public const int ErrorNoReader = -1;

        public static int EnrollUser(IntPtr Template, IntPtr ImagePath, IntPtr GuideMessage, int hOwner, int x1, int y1, int x2, int y2, int core)
        {
            return ErrorNoReader;
        }

        public static int CaptureFP(int hOwner, int x1, int y1, int x2, int y2, int Core)
        {
            return ErrorNoReader;
        }

        public static int VerifyTemplates(IntPtr Templates, int NumTemplates, int SecLevel, int hOwner, int x1, int y1, int x2, int y2, int Core)
        {
            return 0;
        }

        public static int ISReaderAttached()
        {
            return 0;
        }
    }
}
