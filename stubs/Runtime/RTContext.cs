// Stand-in for the DTM runtime (the part of the maker's DTM base that holds the data model and the
// parameter dataset, and calls the plug-in's private functions and screens by name).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using IKS.DTM.PrivateFunctions;
using JALDETO.DtmMainPrototypes;

namespace IKS.DTM.Runtime
{
    /// <summary>The runtime context of one DTM instance: data model, dataset, environment, device connection.</summary>
    public class CRTContext
    {
        public const string PLUGIN_FILE = "PrFunc_ff45d001.dll";

        private readonly Dictionary<string, FunctionArgument> m_Parameters = new Dictionary<string, FunctionArgument>();
        private readonly Dictionary<string, string> m_Initial = new Dictionary<string, string>();
        private readonly CDtmMainPrototypeFF m_Dtm;

        public CRTContext(CDtmMainPrototypeFF a_dtm)
        {
            m_Dtm = a_dtm;
            DtmFolder = a_dtm.InstallationFolder;
            DataModel = new DataSet("DTMDataModel");
            DataModel.ReadXml(Path.Combine(DtmFolder, "XMLData", "DTMDataModel.xml"));
            foreach (DataRow row in DataModel.Tables["Parameter"].Rows)
            {
                var name = Field(row, "Name");
                m_Parameters[name] = new FunctionArgument(name, Field(row, "Value"), Field(row, "Default"), Field(row, "Item"));
                m_Initial[name] = Snapshot(m_Parameters[name]);
            }
            Environment = new CAppEnvironment(DtmFolder, CDevice.Connect(DtmFolder));
        }

        public string DtmFolder { get; }
        public DataSet DataModel { get; }
        public CAppEnvironment Environment { get; }
        public IDictionary<string, FunctionArgument> Parameters { get { return m_Parameters; } }

        private static string Field(DataRow a_row, string a_col)
        {
            return a_row.Table.Columns.Contains(a_col) && !a_row.IsNull(a_col) ? a_row[a_col].ToString() : "";
        }

        private static string Snapshot(IFunctionArgument a_arg)
        {
            return a_arg.Value + " [" + a_arg.TreeItemFlags + "; " + a_arg.ParameterFlags + "]";
        }

        private DataRow FunctionRow(string a_name)
        {
            var row = DataModel.Tables["Function"].Rows.Cast<DataRow>().FirstOrDefault(r => Field(r, "Name") == a_name);
            if (row == null) throw new ArgumentException("No function '" + a_name + "' in the data model.");
            return row;
        }

        /// <summary>Builds the argument array of a function: copies of its parameters (one copy for a parameter named
        /// more than once, so that a value written through either place is the one taken back), and constants ("=value").</summary>
        public FunctionArgument[] BuildArguments(string a_function)
        {
            var list = Field(FunctionRow(a_function), "Args");
            var copies = new Dictionary<string, FunctionArgument>();
            return list.Split(';').Select(s => s.Trim()).Where(s => s.Length > 0).Select(s =>
            {
                if (s.StartsWith("=")) return new FunctionArgument("", s.Substring(1));
                FunctionArgument p;
                if (copies.TryGetValue(s, out p)) return p;
                if (!m_Parameters.TryGetValue(s, out p)) throw new ArgumentException("No parameter '" + s + "' in the data model.");
                // Without a device (offline) the arguments carry no communication items.
                return copies[s] = new FunctionArgument(p.Name, p.Value, p.DefaultValue, Environment.Communication != null ? p.CommunicationItem : "")
                { TreeItemFlags = p.TreeItemFlags, ParameterFlags = p.ParameterFlags };
            }).ToArray();
        }

        /// <summary>Takes the arguments' values and flags back into the dataset; device parameters are written to the device.</summary>
        public void TakeBack(FunctionArgument[] a_args, bool a_writeDevice)
        {
            foreach (var a in a_args.Where(a => a.Name != ""))
            {
                var p = m_Parameters[a.Name];
                if (a_writeDevice && p.Value != a.Value && a.CommunicationItem != "" && Environment.Communication != null)
                    Environment.Communication.writeAsync(a.CommunicationItem, a.Value);
                p.Value = a.Value; p.TreeItemFlags = a.TreeItemFlags; p.ParameterFlags = a.ParameterFlags;
            }
        }

        private Type PluginType(string a_class)
        {
            var asm = Assembly.LoadFrom(Path.Combine(DtmFolder, PLUGIN_FILE));
            var t = asm.GetType(a_class);
            if (t == null) throw new ArgumentException("No class '" + a_class + "' in " + PLUGIN_FILE);
            return t;
        }

        /// <summary>Calls a private function by name, as the data model names it; the arguments' changes go back into the dataset.</summary>
        public object CallFunction(string a_name, FunctionArgument[] a_args = null)
        {
            var row = FunctionRow(a_name);
            var args = a_args ?? BuildArguments(a_name);
            var method = PluginType(Field(row, "Class")).GetMethod(Field(row, "Method"),
                BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static);
            try
            {
                return method.Invoke(null, new object[] { args, Environment });
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
            finally
            {
                TakeBack(args, false);
            }
        }

        /// <summary>Creates a private screen: by its factory function (Method given) or by its class with (args, env).</summary>
        public Control CreateScreen(string a_name, out FunctionArgument[] a_args)
        {
            var row = FunctionRow(a_name);
            var args = BuildArguments(a_name);
            a_args = args;
            object screen;
            if (Field(row, "Method") != "")
                screen = CallFunction(a_name, args);
            else
            {
                try
                {
                    screen = Activator.CreateInstance(PluginType(Field(row, "Class")),
                        BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance, null,
                        new object[] { args, Environment }, null);
                }
                catch (TargetInvocationException ex)
                {
                    throw ex.InnerException;
                }
            }
            var gui = screen as JALDETO.GUI.CJaldetoAuxPrivateGUI;
            if (gui != null)
            {
                gui.UpdateDataRequested += () =>
                {
                    gui.UpdateDataFromExternalControl(args, Environment);
                    TakeBack(args, true);
                };
                m_Screens.Add(Tuple.Create(gui, args));
            }
            return (Control)screen;
        }

        private readonly List<Tuple<JALDETO.GUI.CJaldetoAuxPrivateGUI, FunctionArgument[]>> m_Screens =
            new List<Tuple<JALDETO.GUI.CJaldetoAuxPrivateGUI, FunctionArgument[]>>();

        /// <summary>Sets a dataset parameter (as the frame's parameter view does) and hands it to the open screens that use it.</summary>
        public void SetParameter(string a_name, string a_value)
        {
            m_Parameters[a_name].Value = a_value;
            foreach (var s in m_Screens.Where(s => s.Item2.Any(a => a.Name == a_name)))
            {
                foreach (var a in s.Item2.Where(a => a.Name == a_name)) a.Value = a_value;
                s.Item1.UpdateDataToExternalControl(s.Item2, Environment);
            }
        }

        /// <summary>The parameters whose value or flags differ from the start: "name: old -> new".</summary>
        public IEnumerable<string> ChangedParameters()
        {
            return m_Parameters.Values.Where(p => Snapshot(p) != m_Initial[p.Name])
                .Select(p => p.Name + ": " + m_Initial[p.Name] + " -> " + Snapshot(p));
        }
    }

    /// <summary>The runtime environment handed to the plug-in.</summary>
    public class CAppEnvironment : IAppEnvironment
    {
        /// <summary>Answers message boxes in place of the user when set (tests); otherwise a real message box is shown.</summary>
        public static Func<string, string, MessageBoxButtons, DialogResult> MessageHandler;

        public CAppEnvironment(string a_appPath, ICommunication a_comm)
        {
            AppPath = a_appPath;
            Communication = a_comm;
            Language = "en";
            UserLevel = 2;
            PrivateDialogEnabled = true;
            CurrentAction = TCurrentAction.ae_NOTHING;
        }

        public string Language { get; set; }
        public string AppPath { get; }
        public TCurrentAction CurrentAction { get; set; }
        public int UserLevel { get; set; }
        public bool PrivateDialogEnabled { get; set; }
        public ICommunication Communication { get; }

        public DialogResult ShowMessage(string a_text, string a_caption, MessageBoxButtons a_buttons, MessageBoxIcon a_icon,
            MessageBoxDefaultButton a_defButton = MessageBoxDefaultButton.Button1)
        {
            Console.WriteLine("[message] " + a_caption + ": " + a_text);
            if (MessageHandler != null) return MessageHandler(a_text, a_caption, a_buttons);
            return MessageBox.Show(a_text, a_caption, a_buttons, a_icon, a_defButton);
        }
    }
}
