// Stand-in for the NITGEN fingerprint SDK (NBioBSP), which can't be had here: only the members that
// 004_WELVAVEXSeguridad calls (TSegHuellaDigital.vb). There is no reader and no matching engine on
// this machine: the engine does not start and no fingerprint ever matches.

namespace NITGEN.SDK.NBioBSP
{
    public class NBioAPI
    {
        // The code every call returns: no device, no engine.
        public const uint ErrorNoDevice = 0x0101;

        public class Type
        {
            public class FIR_TEXTENCODE
            {
                public bool IsWideChar { get; set; }
                public string TextFIR { get; set; }
            }

            public class FIR_PAYLOAD
            {
            }
        }

        public class IndexSearch
        {
            public IndexSearch(NBioAPI api)
            {
            }

            public uint InitEngine()
            {
                return ErrorNoDevice;
            }
        }

        public uint VerifyMatch(Type.FIR_TEXTENCODE capturedFIR, Type.FIR_TEXTENCODE storedFIR, ref bool isMatch, Type.FIR_PAYLOAD payload)
        {
            isMatch = false;
            return ErrorNoDevice;
        }
    }
}
