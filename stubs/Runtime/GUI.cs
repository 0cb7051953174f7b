// Stand-in for the maker's private-screen base classes (JALDETO.GUI): CJaldetoAuxPrivateGUI (a screen the runtime
// hosts and exchanges its arguments with), CJaldetoAuxPrivateGUIComm (a screen that talks to the device) and
// CJaldetoAuxGUIMethod (a wizard with a step bar and Back/Next/Cancel buttons).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using IKS.DTM.PrivateFunctions;
using JALDETO.GUI.Controls;

namespace JALDETO.GUI
{
    /// <summary>Base of the private screens: holds the arguments and environment the runtime hands in.</summary>
    public class CJaldetoAuxPrivateGUI : UserControl, IExternGUIControl
    {
        public CJaldetoAuxPrivateGUI() { }

        public CJaldetoAuxPrivateGUI(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            FunctionArguments = a_args;
            AppEnvironment = a_env;
            Translator = new CJaldetoPrivateGUITranslator(a_env);
        }

        public IFunctionArgument[] FunctionArguments { get; set; }
        public IAppEnvironment AppEnvironment { get; set; }

        /// <summary>The screen's translator (made for the environment); screens add their dictionaries to it.</summary>
        public CJaldetoPrivateGUITranslator Translator { get; private set; }

        /// <summary>Raised by RaiseUpdateDataEvent; the runtime answers by calling UpdateDataFromExternalControl at once.</summary>
        public event Action UpdateDataRequested;

        /// <summary>Raised when the runtime has taken the screen's argument values (UpdateDataFromExternalControl).</summary>
        public event Action UpdateDataFromExternalControlFinished;

        /// <summary>Raised when the runtime has handed new argument values to the screen (UpdateDataToExternalControl).</summary>
        public event Action UpdateDataToExternalControlFinished;

        /// <summary>Tells the runtime that the arguments changed; it takes them over before this returns.</summary>
        protected void RaiseUpdateDataEvent()
        {
            UpdateDataRequested?.Invoke();
        }

        /// <summary>The runtime takes the data: the screen's argument values go into the runtime's arguments.</summary>
        public virtual void UpdateDataFromExternalControl(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            CopyArguments(FunctionArguments, a_args);
            UpdateDataFromExternalControlFinished?.Invoke();
        }

        /// <summary>The runtime hands data in: its argument values go into the screen's arguments.</summary>
        public virtual void UpdateDataToExternalControl(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            CopyArguments(a_args, FunctionArguments);
            UpdateDataToExternalControlFinished?.Invoke();
        }

        private static void CopyArguments(IFunctionArgument[] a_from, IFunctionArgument[] a_to)
        {
            if (a_from == null || a_to == null || ReferenceEquals(a_from, a_to)) return;
            for (var i = 0; i < Math.Min(a_from.Length, a_to.Length); i++)
            {
                if (a_from[i] == null || a_to[i] == null || ReferenceEquals(a_from[i], a_to[i])) continue;
                a_to[i].Value = a_from[i].Value;
                a_to[i].TreeItemFlags = a_from[i].TreeItemFlags;
                a_to[i].ParameterFlags = a_from[i].ParameterFlags;
            }
        }

        /// <summary>Asked by the host before it closes the screen: False keeps it open.</summary>
        public virtual bool Close() { return true; }

        /// <summary>Loads the dictionaries for the language and translates the buttons that carry a TranslatorKey.</summary>
        public virtual void SetLanguage(string a_lng)
        {
            if (Translator == null) return;
            Translator.RunTranslation(a_lng);
            TranslateButtons(Controls);
        }

        private void TranslateButtons(Control.ControlCollection a_controls)
        {
            foreach (Control c in a_controls)
            {
                var button = c as CJaldetoButton;
                if (button != null && !string.IsNullOrEmpty(button.TranslatorKey))
                    button.Text = Translator.GetEntry(button.TranslatorKey);
                TranslateButtons(c.Controls);
            }
        }
    }

    /// <summary>Base of the screens that talk to the device: forwards communication errors, writes arguments to the device.</summary>
    public class CJaldetoAuxPrivateGUIComm : CJaldetoAuxPrivateGUI
    {
        private ICommunication m_Comm;
        private readonly HashSet<string> m_PendingWrites = new HashSet<string>();

        public CJaldetoAuxPrivateGUIComm() { }

        public CJaldetoAuxPrivateGUIComm(IFunctionArgument[] a_args, IAppEnvironment a_env) : base(a_args, a_env)
        {
            m_Comm = a_env?.Communication;
            if (m_Comm == null) return;
            m_Comm.ErrorAsyncEvent += OnErrorAsync;
            m_Comm.WriteAsyncEvent += OnWriteAsync;
        }

        /// <summary>When True, a write started by WriteToDevice that fails is reported in a message box.</summary>
        public bool ShowErrorDlg { get; set; } = true;

        /// <summary>All writes started by WriteToDevice are confirmed.</summary>
        public event Action CommTransactionsFinished;

        /// <summary>A write started by WriteToDevice failed (the other pending writes are dropped).</summary>
        public event CommunicationItemEventHandler CommTransactionsFinishedWithError;

        /// <summary>Called for every communication error of the device connection.</summary>
        protected virtual void ICommunication_ErrorAsyncEvent(ICommunicationItemEventArgs a_args) { }

        /// <summary>Writes the values of the arguments that have a communication item to the device.</summary>
        public void WriteToDevice(IFunctionArgument[] a_args)
        {
            var args = (a_args ?? new IFunctionArgument[0]).Where(a => a != null && !string.IsNullOrEmpty(a.CommunicationItem)).ToArray();
            if (args.Length == 0 || m_Comm == null)
            {
                CommTransactionsFinished?.Invoke();
                return;
            }
            foreach (var a in args) m_PendingWrites.Add(a.CommunicationItem);
            m_Comm.openConnection(TValidateType.vtSession);
            foreach (var a in args) m_Comm.writeAsync(a.CommunicationItem, a.Value);
        }

        private void OnWriteAsync(ICommunicationItemEventArgs a_args)
        {
            if (!m_PendingWrites.Remove(a_args.Item)) return;
            if (a_args.ResponseCodeClass == TResponseCodeClass.rcc_Error)
                FinishWithError(a_args);
            else if (m_PendingWrites.Count == 0)
                CommTransactionsFinished?.Invoke();
        }

        private void OnErrorAsync(ICommunicationItemEventArgs a_args)
        {
            if (m_PendingWrites.Remove(a_args.Item)) FinishWithError(a_args);
            ICommunication_ErrorAsyncEvent(a_args);
        }

        private void FinishWithError(ICommunicationItemEventArgs a_args)
        {
            m_PendingWrites.Clear();
            if (ShowErrorDlg && AppEnvironment != null)
                AppEnvironment.ShowMessage("Writing '" + a_args.Item + "' to the device failed.", "Communication",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            CommTransactionsFinishedWithError?.Invoke(a_args);
        }

        protected override void Dispose(bool disposing)
        {
            if (m_Comm != null)
            {
                m_Comm.ErrorAsyncEvent -= OnErrorAsync;
                m_Comm.WriteAsyncEvent -= OnWriteAsync;
                m_Comm = null;
            }
            base.Dispose(disposing);
        }
    }

    /// <summary>
    /// Base of the wizards ("methods"): a caption band at the top and the step bar CJaldetoProgressBar1 at the bottom.
    /// State 0 is the start page, 1..Steps the steps. A click on Back/Next/Cancel moves the bar to the proposed state
    /// (Next: State+1, or 0 after the last step; Back: State-1, not below 0; Cancel: 0) and then calls StateChanged with
    /// the button (Tag "Back"/"Next"/"Cancel") and that state; the wizard may set State to put the bar elsewhere.
    /// </summary>
    public class CJaldetoAuxGUIMethod : CJaldetoAuxPrivateGUIComm
    {
        private readonly Label m_Header = new Label();
        private string m_Caption = "";
        private string m_TranslatorKey = "";

        public CJaldetoAuxGUIMethod() { Build(); }

        public CJaldetoAuxGUIMethod(IFunctionArgument[] a_args, IAppEnvironment a_env) : base(a_args, a_env) { Build(); }

        private void Build()
        {
            m_Header.Dock = DockStyle.Top;
            m_Header.Height = 32;
            m_Header.TextAlign = ContentAlignment.MiddleLeft;
            m_Header.Font = new Font("Arial", 9f, FontStyle.Bold);
            m_Header.BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_NAVIGATION;
            CJaldetoProgressBar1 = new CJaldetoProgressBar { Dock = DockStyle.Bottom, Name = "CJaldetoProgressBar1" };
            CJaldetoProgressBar1.ButtonClicked += (button, state) =>
            {
                State = state;
                StateChanged(button, state);
            };
            Controls.Add(m_Header);
            Controls.Add(CJaldetoProgressBar1);
        }

        /// <summary>The step bar with the Back/Next/Cancel buttons.</summary>
        public CJaldetoProgressBar CJaldetoProgressBar1 { get; private set; }

        /// <summary>Number of steps after the start page.</summary>
        public int Steps
        {
            get { return CJaldetoProgressBar1.Steps; }
            set { CJaldetoProgressBar1.Steps = value; }
        }

        /// <summary>The state the bar shows (0 = start page); setting it does not call StateChanged.</summary>
        public int State
        {
            get { return CJaldetoProgressBar1.State; }
            set { CJaldetoProgressBar1.State = value; }
        }

        /// <summary>The caption band's text (a dictionary key or a plain text).</summary>
        public string Caption
        {
            get { return m_Caption; }
            set { m_Caption = value ?? ""; UpdateHeader(); }
        }

        /// <summary>Dictionary key of the caption; takes the place of Caption when set.</summary>
        public string TranslatorKey
        {
            get { return m_TranslatorKey; }
            set { m_TranslatorKey = value ?? ""; UpdateHeader(); }
        }

        private void UpdateHeader()
        {
            var key = m_TranslatorKey != "" ? m_TranslatorKey : m_Caption;
            m_Header.Text = "  " + (Translator != null ? Translator.GetEntry(key) : key);
        }

        /// <summary>Called when Back, Next or Cancel is pressed, with the button and the state the bar moved to.</summary>
        protected virtual void StateChanged(CJaldetoButton Sender, int a_NewState) { }

        public override void SetLanguage(string a_lng)
        {
            base.SetLanguage(a_lng);
            UpdateHeader();
        }
    }
}
