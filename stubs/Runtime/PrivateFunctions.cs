// Stand-in for the DTM runtime's private-functions interface (namespace IKS.DTM.PrivateFunctions):
// the argument and environment types the runtime hands to the plug-in's functions and screens.
using System;
using System.Globalization;
using System.Windows.Forms;

namespace IKS.DTM.PrivateFunctions
{
    public enum TCurrentAction { ae_NOTHING, ae_UPLOADING, ae_DOWNLOADING, ae_OPENDEVICEFILE }

    [Flags]
    public enum TTreeItemFlags { ftf_NONE = 0, ftf_HIDDEN_ITEM = 1, ftf_READ_ONLY_ITEM = 2, IsEnabled = 4 }

    [Flags]
    public enum TParameterFlags
    {
        pf_NONE = 0, pf_GUI_INVISIBLE = 1, pf_NORMALMODE_READONLY = 2, pf_TARGETMODE_INVERTED = 4, pf_TARGETMODE_READONLY = 8
    }

    public enum TValidateType { vtSession, VALIDATE_CONNECTION = vtSession }

    public enum TResponseCodeClass { rcc_OK, rcc_Error, RC_CLASS_IKS }

    /// <summary>A private screen or control the runtime hosts in the DTM window.</summary>
    public interface IExternGUIControl { }

    public interface IFunctionArgument
    {
        string Name { get; }
        string Value { get; set; }
        int IntValue { get; set; }
        double DoubleValue { get; set; }
        string DefaultValue { get; }
        string CommunicationItem { get; }
        TTreeItemFlags TreeItemFlags { get; set; }
        TParameterFlags ParameterFlags { get; set; }
    }

    public interface ICommunicationItemEventArgs
    {
        string Item { get; }
        TResponseCodeClass ResponseCodeClass { get; }
        byte[] ResponseCode { get; }
    }

    public interface IReadItemEventArgs : ICommunicationItemEventArgs
    {
        string Value { get; }
        ushort IntValue { get; }
    }

    public delegate void CommunicationItemEventHandler(ICommunicationItemEventArgs a_args);
    public delegate void ReadItemEventHandler(IReadItemEventArgs a_args);

    /// <summary>Online access to the device; replies arrive asynchronously on the UI thread.</summary>
    public interface ICommunication
    {
        void openConnection(TValidateType a_type);
        void closeConnection();
        void readAsync(string a_item);
        void readAsyncGroup(string[] a_items);
        void writeAsync(string a_item, string a_value);
        void writeAsyncGroup(string[] a_items, string[] a_values);
        void abortAllAsync();
        event CommunicationItemEventHandler ErrorAsyncEvent;
        event ReadItemEventHandler ReadAsyncEvent;
        event CommunicationItemEventHandler WriteAsyncEvent;
    }

    public interface IAppEnvironment
    {
        string Language { get; }
        string AppPath { get; }
        TCurrentAction CurrentAction { get; }
        int UserLevel { get; }
        bool PrivateDialogEnabled { get; }
        ICommunication Communication { get; }
        DialogResult ShowMessage(string a_text, string a_caption, MessageBoxButtons a_buttons, MessageBoxIcon a_icon,
            MessageBoxDefaultButton a_defButton = MessageBoxDefaultButton.Button1);
    }

    /// <summary>One argument: a parameter of the dataset or a constant. Value, IntValue and DoubleValue are views of one value.</summary>
    public class FunctionArgument : IFunctionArgument
    {
        public FunctionArgument(string a_name, string a_value, string a_default = "", string a_item = "")
        {
            Name = a_name; Value = a_value; DefaultValue = a_default; CommunicationItem = a_item ?? "";
        }
        public string Name { get; }
        public string Value { get; set; }
        public int IntValue
        {
            get { return unchecked((int)(long)Math.Round(DoubleValue)); }
            set { Value = value.ToString(CultureInfo.InvariantCulture); }
        }
        public double DoubleValue
        {
            get
            {
                double d;
                return double.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0.0;
            }
            set { Value = value.ToString("R", CultureInfo.InvariantCulture); }
        }
        public string DefaultValue { get; }
        public string CommunicationItem { get; }
        public TTreeItemFlags TreeItemFlags { get; set; }
        public TParameterFlags ParameterFlags { get; set; }
    }
}
