// Stand-in for the maker's DTM base classes and registration services (JALDETO.DtmMainPrototypes,
// IKS.DTM.DeviceDTM.Presentation, IKS.DTM.FDT.Runtime) and anchor types of IKS.DeviceClasses.Ff and
// IKS.FieldCommProtocol. No COM here: registration is recorded in a table.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using IKS.DTM.Runtime;

namespace IKS.DeviceClasses.Ff
{
    /// <summary>Anchor of the FF device class namespace.</summary>
    public static class FfDeviceClass { public const string Protocol = "FF"; }
}

namespace IKS.FieldCommProtocol
{
    /// <summary>Anchor of the field communication protocol namespace.</summary>
    public static class FieldCommProtocolInfo { public const string Name = "Foundation Fieldbus H1"; }
}

namespace JALDETO.DtmMainPrototypes
{
    /// <summary>The DTM business object base for FF devices.</summary>
    public class CDtmMainPrototypeFF
    {
        protected CDtmMainPrototypeFF(string a_installationFolder)
        {
            InstallationFolder = a_installationFolder;
        }

        public string InstallationFolder { get; }

        /// <summary>The runtime context; set once the DTM instance is initialised.</summary>
        public CRTContext RTContext { get; private set; }

        /// <summary>Initialises a new DTM instance (as the frame's InitNew).</summary>
        public void InitNew()
        {
            RTContext = new CRTContext(this);
        }

        public virtual void AboutDialog() { }
    }
}

namespace IKS.DTM.DeviceDTM.Presentation
{
    /// <summary>The DTM window the frame embeds; private screens are hosted in it.</summary>
    public class CDtmActiveXInterface : System.Windows.Forms.UserControl
    {
    }
}

namespace IKS.DTM.FDT.Runtime
{
    /// <summary>Records registrations in a table instead of the registry.</summary>
    public static class CRTRegisterServices
    {
        public enum RTCommProtocolId { FF, HART, PROFIBUS }

        public class Entry
        {
            public string ProgId, ClassId, TypeName;
            public RTCommProtocolId Protocol;
            public override string ToString() { return ProgId + " {" + ClassId + "} " + TypeName + " protocol=" + Protocol; }
        }

        public static readonly Dictionary<string, Entry> Table = new Dictionary<string, Entry>();

        public static void Register(Type t, RTCommProtocolId protocol)
        {
            var progId = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute));
            var guid = (GuidAttribute)Attribute.GetCustomAttribute(t, typeof(GuidAttribute));
            Table[t.FullName] = new Entry
            {
                ProgId = progId != null ? progId.Value : t.FullName, ClassId = guid != null ? guid.Value : "",
                TypeName = t.AssemblyQualifiedName, Protocol = protocol
            };
        }

        public static void Unregister(Type t)
        {
            Table.Remove(t.FullName);
        }
    }
}
