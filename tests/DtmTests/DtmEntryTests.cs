/*
 * Drives the DTM through the test frame and checks what the frame sees: the created DTM's type,
 * folder and runtime, the About text before and after InitNew, the window's size and assembly
 * name, and a register-then-unregister round trip. The About test uses ModalBox to catch and close
 * the modal message box, so the call returns.
 */
using System;
using System.IO;
using System.Linq;
using ff45d001_1_00;
using IKS.DTM.FDT.Runtime;
using Xunit;

namespace DtmTests
{
    public class DtmEntryTests
    {
        [Fact]
        public void CreatedByProgIdAndInitialisedTheDtmKnowsItsFolderAndRuntime()
        {
            var dtm = FdtFrame.Program.CreateDtm();
            Assert.IsType<CDtmMain>(dtm);
            // Only a trailing '/' is trimmed from BaseDirectory before it is compared with the
            // folder the DTM reports.
            Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/'), dtm.InstallationFolder);
            Assert.NotNull(dtm.RTContext);
            Assert.Equal(dtm.InstallationFolder, dtm.RTContext.Environment.AppPath);
        }

        [Fact]
        public void AboutShowsTheVersionOnlyOnceInitialised()
        {
            var dtm = new CDtmMain();
            // Before InitNew the version part is empty, so the expected text ends right after the
            // prefix.
            var before = ModalBox.CatchMessageBox(dtm.AboutDialog);
            Assert.Equal(Tuple.Create("IKS DTM Version: ", "About IKS DTM"), before);
            dtm.InitNew();
            var after = ModalBox.CatchMessageBox(dtm.AboutDialog);
            Assert.Equal(Tuple.Create("IKS DTM Version: 1.0.0.0", "About IKS DTM"), after);
        }

        [Fact]
        public void TheDtmWindowIsTheGuiControlWithItsAssemblyName()
        {
            var gui = (CDtmGUIControl)FdtFrame.Program.CreateGUIControl(FdtFrame.Program.CreateDtm());
            Assert.Equal(new System.Drawing.Size(776, 640), gui.Size);
            Assert.Equal("ff45d001_1_00, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null", gui.AssemblyName);
        }

        [Fact]
        public void RegistrationRecordsTheControlWithProtocolFfAndUnregistrationRemovesIt()
        {
            var asm = typeof(CDtmMain).Assembly;
            FdtFrame.Program.RunRegistration(asm, true);
            // Single() requires exactly one entry for the assembly, so an entry left over from
            // another registration would fail this test.
            var entry = CRTRegisterServices.Table(asm).Values.Single();
            Assert.Equal("ff45d001_1_00.CDtmGUIControl", entry.ProgId);
            Assert.Equal(CDtmGUIControl.ClassId, entry.ClassId);
            Assert.Equal(CRTRegisterServices.RTCommProtocolId.FF, entry.Protocol);
            FdtFrame.Program.RunRegistration(asm, false);
            Assert.Empty(CRTRegisterServices.Table(asm));
        }
    }
}
