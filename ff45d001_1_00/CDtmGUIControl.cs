using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
// declare namespace according to the contract with FDT (media name)
namespace ff45d001_1_00
{
  [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly")] // suppress stylecop error

  [System.Runtime.InteropServices.ProgId("ff45d001_1_00.CDtmGUIControl"),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
    Microsoft.VisualBasic.ComClass(CDtmGUIControl.ClassId, CDtmGUIControl.InterfaceId, CDtmGUIControl.EventsId),
    System.Runtime.InteropServices.ComVisible(true),
    System.Runtime.InteropServices.Guid(CDtmGUIControl.ClassId)]
  public class CDtmGUIControl : IKS.DTM.DeviceDTM.Presentation.CDtmActiveXInterface, CDtmGUIControl._CDtmGUIControl
  {
    /// ----------------------------------------------------

    // NOTE: Hier garnichts öndern

    #region COM Registration... do not change

    [System.Runtime.InteropServices.ComRegisterFunction]
    public static void RegisterFunction(System.Type t)
    {
      // Runs when the assembly is registered for COM; the type is recorded with the FF
      // communication protocol id so hosts can find it as a fieldbus control.
      IKS.DTM.FDT.Runtime.CRTRegisterServices.Register(
        t, IKS.DTM.FDT.Runtime.CRTRegisterServices.RTCommProtocolId.FF);
    }

    // called by the IKSRegsvrCLI tool to unregister at Windows
    [System.Runtime.InteropServices.ComUnregisterFunction]
    public static void UnregisterFunction(System.Type t)
    {
      // Runs when the assembly is unregistered and removes the entries that RegisterFunction made
      // for the same type.
      IKS.DTM.FDT.Runtime.CRTRegisterServices.Unregister(t);
    }

    /// <summary>
    /// Identifies the Full Qualified Path of the .NET Assembly implementing this component 
    /// according to the FDT rules.
    /// <para>
    /// Currently used if this ActiveX contol is instantiated FDT/Frametype aggregated.
    /// </para>
    /// </summary>
    public string AssemblyName
    {
      get
      {
        // Returns the full assembly display name (name, version, culture, public key token), not a
        // file path.
        return System.Reflection.Assembly.GetExecutingAssembly().ToString();
      }
    }


    /// ----------------------------------------------------

    #endregion COM Registration... do not change


    /// ----------------------------------------------------

    #region Component GUID

    // NOTE: nur Syntax und den Namen des Interface wenn nötig anpassen
    // GUIDs of the class, the interface and the event interface.
    /// <summary>
    /// Identifies this class
    /// </summary>
    public const string ClassId = "E50BB37D-F706-45c0-9F6A-74190BEB7BA6";
    /// <summary>
    /// Identifies the public (external) interfaces of this class.
    /// </summary>
    public const string InterfaceId = "1A23AB1A-E1D0-4b8d-8B1E-0F3FE0CE14B4";
    /// <summary>
    /// Identifies the events interfaces of this class.
    /// </summary>
    public const string EventsId = "1A39F7C5-000A-497b-BB9C-CA5D3CCAFD72";
    /// <summary>
    /// Identifies the ProgId for this class.
    /// </summary>
    public const string ProgIdId = "ff45d001_1_00.CDtmGUIControl";

    /// <summary>
    /// This GUID must match InterfaceId, which ComClass also names as the interface of this class.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute(CDtmGUIControl.InterfaceId),
      System.Runtime.InteropServices.ComVisible(true)]
    public interface _CDtmGUIControl
    {
      /// <summary>
      /// COM clients read AssemblyName through DispId 1 on the property and its getter, so both ids
      /// must stay the same.
      /// </summary>
      [System.Runtime.InteropServices.DispId(1)]
      string AssemblyName { [System.Runtime.InteropServices.DispId(1)] get; }
    }
   
    /// ----------------------------------------------------
    #endregion Component GUID
    // SERIOUS do not change
    #region Constructors and Destructors

    private System.ComponentModel.IContainer components;

    /// <summary>
    /// The host creates this control through COM, so the constructor must stay public and take no
    /// parameters.
    /// </summary>
    public CDtmGUIControl()
    {
      this.InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
      // The container is disposed only on an explicit Dispose, never from the finalizer, where
      // managed members may already be gone.
      if (disposing && (this.components != null))
      {
        this.components.Dispose();
      }
      // The base class is always called last so it can release its own resources, whether
      // disposing is true or false.
      base.Dispose(disposing);
    }

    #endregion Constructors and Destructors
    // SERIOUS 
    #region Component initialization
    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      this.Name = "CDtmGUIControl";
      // YOU have to define the correct width and height yourself in Creating your Session class
      this.Size = new System.Drawing.Size(776, 640);
    }

    #endregion Component initialization
  }
}
