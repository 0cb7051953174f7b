using IKS.DeviceClasses.Ff;
using JALDETO.DtmMainPrototypes;
using IKS.FieldCommProtocol;
using System;
using System.Reflection;

namespace ff45d001_1_00
{
  [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1049:TypesThatOwnNativeResourcesShouldBeDisposable")] // Suppress StyleCop error

  [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
    System.Runtime.InteropServices.ProgId("ff45d001_1_00.CDtmMain"),
    Microsoft.VisualBasic.ComClass(CDtmMain.ClassId, CDtmMain.InterfaceId, CDtmMain.EventsId),
    System.Runtime.InteropServices.ComVisible(true),
    System.Runtime.InteropServices.Guid(CDtmMain.ClassId)]
  public class CDtmMain : CDtmMainPrototypeFF, CDtmMain._CDtmMain
  {
    /// ----------------------------------------------------

    #region  Copnstructor

    public CDtmMain() : base(GetInstallationPath())
    {
    }

    private static string GetInstallationPath()
    {
      // CodeBase is a file URI rather than a plain path, so it goes through Uri to get LocalPath
      // with escapes removed and a local file path.
      Uri _filePath = new Uri(MethodBase.GetCurrentMethod().DeclaringType.Assembly.CodeBase);

      // The base class receives the folder that holds this assembly, not the path of the assembly
      // file itself.
      return System.IO.Path.GetDirectoryName(_filePath.LocalPath);
    }

    #endregion

    /// ----------------------------------------------------

    #region Component GUID
   
    // GUIDs of the class, the interface and the event interface.
    /// <summary>
    /// Identifies this class
    /// </summary>
    public const string ClassId = "36D17EB7-6DAD-4629-B361-92E5E203C33B";
    /// <summary>
    /// Identifies the public (external) interfaces of this class.
    /// </summary>
    public const string InterfaceId = "19D0A7F0-9F70-4e17-808C-3708B4037285";
    /// <summary>
    /// Identifies the events interfaces of this class.
    /// </summary>
    public const string EventsId = "00FA695B-8B6F-4242-9BAF-844821B8708A";
    /// <summary>
    /// Identifies the ProgId for this class.
    /// </summary>
    public const string ProgIdId = "ff45d001_1_00.CDtmMain";

    /// <summary>
    /// This GUID must stay equal to InterfaceId, because ComClass and the interface both use it to
    /// expose AboutDialog to COM clients.
    /// </summary>
    [System.Runtime.InteropServices.Guid(CDtmMain.InterfaceId)]
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface _CDtmMain
    {
      /// <summary>
      /// COM late-bound callers invoke AboutDialog through DispId 1, so this number must not
      /// change.
      /// </summary>
      [System.Runtime.InteropServices.DispId(1)]
      void AboutDialog();
    }

    #endregion

    /// ----------------------------------------------------
    /// <summary>
    /// Shows the Info/ About dialog of the DTM
    /// </summary>
    public override void AboutDialog()
    {
      String _version = "IKS DTM Version: ";

      // Without a runtime context the dialog shows only the prefix text with no version.
      if (this.RTContext != null)
      {
        // The version is read from the assembly that defines the runtime type, so a derived class
        // in another assembly reports its own version.
        Version _fileVersion = Assembly.GetAssembly(this.GetType()).GetName().Version;

        if (_fileVersion != null)
        {
          _version += String.Format("{0}.{1}.{2}.{3}", _fileVersion.Major, _fileVersion.Minor, _fileVersion.Build, _fileVersion.Revision);
        }
        else
          _version += "not yet accessible";
      }

      System.Windows.Forms.MessageBox.Show(_version, "About IKS DTM");
    }
  }
}
