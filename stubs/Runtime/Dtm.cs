// Stand-in for the maker's DTM base classes and registration services (JALDETO.DtmMainPrototypes,
// IKS.DTM.DeviceDTM.Presentation, IKS.DTM.FDT.Runtime) and anchor types of IKS.DeviceClasses.Ff and
// IKS.FieldCommProtocol. No COM here: registration is recorded in a table kept in a file beside the DTM assembly.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using IKS.DTM.Runtime;

namespace IKS.DeviceClasses.Ff
{
    /// <summary>Anchor of the FF device class namespace.</summary>
    public static class FfDeviceClass { }
}

namespace IKS.FieldCommProtocol
{
    /// <summary>Anchor of the field communication protocol namespace.</summary>
    public static class FieldCommProtocolInfo { }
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
    /// <summary>Records registrations in a table instead of the registry. The table lasts between runs in a file beside
    /// the registered assembly (one tab-separated entry a line; no file while the table is empty).</summary>
    public static class CRTRegisterServices
    {
        private const string TABLE_FILE = "registrations.txt";

        public enum RTCommProtocolId { FF }

        public class Entry
        {
            public string ProgId, ClassId, TypeName;
            public RTCommProtocolId Protocol;
            public override string ToString() { return ProgId + " {" + ClassId + "} " + TypeName + " protocol=" + Protocol; }
        }

        /// <summary>The registrations recorded for the assembly's folder, by type name.</summary>
        public static Dictionary<string, Entry> Table(Assembly a_asm)
        {
            var table = new Dictionary<string, Entry>();
            var path = TablePath(a_asm);
            if (File.Exists(path))
                foreach (var f in File.ReadAllLines(path).Select(l => l.Split('\t')))
                    table[f[0]] = new Entry
                    {
                        ProgId = f[1], ClassId = f[2], TypeName = f[3],
                        Protocol = (RTCommProtocolId)Enum.Parse(typeof(RTCommProtocolId), f[4])
                    };
            return table;
        }

        private static string TablePath(Assembly a_asm)
        {
            return Path.Combine(Path.GetDirectoryName(a_asm.Location), TABLE_FILE);
        }

        private static void Save(Assembly a_asm, Dictionary<string, Entry> a_table)
        {
            if (a_table.Count == 0) { File.Delete(TablePath(a_asm)); return; }
            File.WriteAllLines(TablePath(a_asm), a_table.Select(kv => string.Join("\t", kv.Key, kv.Value.ProgId,
                kv.Value.ClassId, kv.Value.TypeName, kv.Value.Protocol.ToString())));
        }

        public static void Register(Type t, RTCommProtocolId protocol)
        {
            var progId = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute));
            var guid = (GuidAttribute)Attribute.GetCustomAttribute(t, typeof(GuidAttribute));
            var table = Table(t.Assembly);
            table[t.FullName] = new Entry
            {
                ProgId = progId != null ? progId.Value : t.FullName, ClassId = guid != null ? guid.Value : "",
                TypeName = t.AssemblyQualifiedName, Protocol = protocol
            };
            Save(t.Assembly, table);
        }

        public static void Unregister(Type t)
        {
            var table = Table(t.Assembly);
            table.Remove(t.FullName);
            Save(t.Assembly, table);
        }
    }
}
