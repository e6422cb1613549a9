// Stand-in for the DigitalPersona fingerprint SDK (DPFP), which can't be had here: only the members
// that 004_WELVAVEXSeguridad calls (TSegUsuario.8.vb). There is no reader and no matching engine on
// this machine: no feature set is ever extracted and no template is ever verified.

using System.IO;

namespace DPFP
{
    public class Template
    {
        public Template(Stream stream)
        {
        }
    }

    public class Sample
    {
        public Sample(Stream stream)
        {
        }
    }

    public class FeatureSet
    {
    }
}

namespace DPFP.Capture
{
    public enum CaptureFeedback
    {
        None,
        Good
    }
}

namespace DPFP.Processing
{
    public enum DataPurpose
    {
        Verification
    }

    public class FeatureExtraction
    {
        // No engine: the feedback stays None, so callers get no feature set.
        public void CreateFeatureSet(Sample sample, DataPurpose purpose, ref DPFP.Capture.CaptureFeedback feedback, ref FeatureSet features)
        {
            feedback = DPFP.Capture.CaptureFeedback.None;
        }
    }
}

namespace DPFP.Verification
{
    public class Verification
    {
        public class Result
        {
            public bool Verified { get; set; }
        }

        // No engine: nothing is verified.
        public void Verify(FeatureSet features, Template template, Result result)
        {
            result.Verified = false;
        }
    }
}
