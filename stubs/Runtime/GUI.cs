// Stand-in for the maker's private-screen base classes (JALDETO.GUI).
using System;
using IKS.DTM.PrivateFunctions;

namespace JALDETO.GUI
{
    /// <summary>Base of the private screens: holds the arguments and environment the runtime hands in.</summary>
    public class CJaldetoAuxPrivateGUI : System.Windows.Forms.UserControl, IExternGUIControl
    {
        public CJaldetoAuxPrivateGUI() { }

        public CJaldetoAuxPrivateGUI(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            FunctionArguments = a_args;
            AppEnvironment = a_env;
        }

        public IFunctionArgument[] FunctionArguments { get; set; }
        public IAppEnvironment AppEnvironment { get; set; }

        /// <summary>Raised by RaiseUpdateDataEvent; the runtime answers by calling UpdateDataFromExternalControl at once.</summary>
        public event Action UpdateDataRequested;

        public virtual void UpdateDataFromExternalControl(IFunctionArgument[] a_args, IAppEnvironment a_env) { }

        protected void RaiseUpdateDataEvent()
        {
            UpdateDataRequested?.Invoke();
        }

        public virtual bool Close() { return true; }
    }
}
