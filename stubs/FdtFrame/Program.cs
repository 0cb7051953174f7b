// Stand-in for the FDT frame application: creates the DTM by ProgId, initialises it and, by command line,
// shows About, runs the registration functions, calls a private function or opens a private screen.
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using IKS.DTM.DeviceDTM.Presentation;
using IKS.DTM.FDT.Runtime;
using IKS.DTM.PrivateFunctions;
using JALDETO.DtmMainPrototypes;

namespace FdtFrame
{
    public static class Program
    {
        public const string DTM_PROGID = "ff45d001_1_00.CDtmMain";

        [STAThread]
        public static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            var dtm = CreateDtm();
            var command = args.Length > 0 ? args[0] : "";
            switch (command)
            {
                case "about":
                    dtm.AboutDialog();
                    break;
                case "register":
                case "unregister":
                    var asm = dtm.GetType().Assembly;
                    var before = CRTRegisterServices.Table(asm).Count;
                    RunRegistration(asm, command == "register");
                    var table = CRTRegisterServices.Table(asm);
                    foreach (var e in table.Values) Console.WriteLine(e);
                    Console.WriteLine("registered: " + before + " -> " + table.Count);
                    break;
                case "call":
                    SetValues(dtm, args.Skip(2));
                    Console.WriteLine(Call(dtm, args[1]));
                    break;
                case "open":
                    SetValues(dtm, args.Skip(2));
                    Open(dtm, args[1]);
                    foreach (var change in dtm.RTContext.ChangedParameters()) Console.WriteLine("changed " + change);
                    break;
                default:
                    Application.Run(HostForm(CreateGUIControl(dtm), null));
                    break;
            }
            return 0;
        }

        /// <summary>Creates the DTM by its ProgId and initialises it.</summary>
        public static CDtmMainPrototypeFF CreateDtm()
        {
            Assembly.Load("ff45d001_1_00");
            var dtm = (CDtmMainPrototypeFF)Microsoft.VisualBasic.Interaction.CreateObject(DTM_PROGID);
            dtm.InitNew();
            return dtm;
        }

        /// <summary>Calls the [ComRegisterFunction] / [ComUnregisterFunction] found on each public class or its bases.</summary>
        public static void RunRegistration(Assembly a_asm, bool a_register)
        {
            var attr = a_register ? typeof(ComRegisterFunctionAttribute) : typeof(ComUnregisterFunctionAttribute);
            foreach (var t in a_asm.GetExportedTypes().Where(t => t.IsClass))
                for (var b = t; b != null; b = b.BaseType)
                {
                    var m = b.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly)
                        .FirstOrDefault(x => x.IsDefined(attr, false));
                    if (m == null) continue;
                    m.Invoke(null, new object[] { t });
                    break;
                }
        }

        public static void SetValues(CDtmMainPrototypeFF a_dtm, System.Collections.Generic.IEnumerable<string> a_pairs)
        {
            foreach (var pair in a_pairs)
            {
                var i = pair.IndexOf('=');
                if (pair.Substring(0, i) == "CurrentAction")
                    a_dtm.RTContext.Environment.CurrentAction = (TCurrentAction)Enum.Parse(typeof(TCurrentAction), pair.Substring(i + 1));
                else
                    a_dtm.RTContext.Parameters[pair.Substring(0, i)].Value = pair.Substring(i + 1);
            }
        }

        /// <summary>Calls a private function; returns the result and every argument whose value or flags changed.</summary>
        public static string Call(CDtmMainPrototypeFF a_dtm, string a_function)
        {
            var args = a_dtm.RTContext.BuildArguments(a_function);
            var before = args.Select(Describe).ToArray();
            var result = "result: " + a_dtm.RTContext.CallFunction(a_function, args);
            for (int i = 0; i < args.Length; i++)
                if (Describe(args[i]) != before[i])
                    result += Environment.NewLine + "arg " + i + " " + args[i].Name + ": " + before[i] + " -> " + Describe(args[i]);
            return result;
        }

        private static string Describe(IFunctionArgument a_arg)
        {
            return a_arg.Value + " [" + a_arg.TreeItemFlags + "; " + a_arg.ParameterFlags + "]";
        }

        public static CDtmActiveXInterface CreateGUIControl(CDtmMainPrototypeFF a_dtm)
        {
            var t = a_dtm.GetType().Assembly.GetExportedTypes().First(x => typeof(CDtmActiveXInterface).IsAssignableFrom(x));
            return (CDtmActiveXInterface)Activator.CreateInstance(t);
        }

        /// <summary>Opens a private screen in the DTM window; returns when the window is closed.</summary>
        public static void Open(CDtmMainPrototypeFF a_dtm, string a_screen)
        {
            FunctionArgument[] args;
            var screen = a_dtm.RTContext.CreateScreen(a_screen, out args);
            var gui = CreateGUIControl(a_dtm);
            screen.Dock = DockStyle.Fill;
            gui.Controls.Add(screen);
            var form = HostForm(gui, screen as JALDETO.GUI.CJaldetoAuxPrivateGUI);
            form.Shown += (s, e) => new System.Threading.Thread(() => ReadParameters(a_dtm, form)) { IsBackground = true }.Start();
            Application.Run(form);
        }

        /// <summary>The frame's parameter view: each "name=value" line on standard input sets a parameter while a screen is open.</summary>
        private static void ReadParameters(CDtmMainPrototypeFF a_dtm, Form a_form)
        {
            string line;
            while ((line = Console.In.ReadLine()) != null)
            {
                var i = line.IndexOf('=');
                if (i <= 0) continue;
                string name = line.Substring(0, i).Trim(), value = line.Substring(i + 1).Trim();
                a_form.BeginInvoke((Action)(() => a_dtm.RTContext.SetParameter(name, value)));
            }
        }

        private static Form HostForm(CDtmActiveXInterface a_gui, JALDETO.GUI.CJaldetoAuxPrivateGUI a_screen)
        {
            var form = new Form { Text = (string)a_gui.GetType().GetProperty("AssemblyName").GetValue(a_gui, null), ClientSize = a_gui.Size };
            a_gui.Dock = DockStyle.Fill;
            form.Controls.Add(a_gui);
            if (a_screen != null)
                form.FormClosing += (s, e) => e.Cancel = !a_screen.Close();
            return form;
        }
    }
}
