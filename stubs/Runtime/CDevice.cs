// Stand-in for the FF field device behind ICommunication (placeholder until the device issue).
using IKS.DTM.PrivateFunctions;

namespace IKS.DTM.Runtime
{
    public static class CDevice
    {
        public static ICommunication Connect(string a_dtmFolder) { return null; }
    }
}
