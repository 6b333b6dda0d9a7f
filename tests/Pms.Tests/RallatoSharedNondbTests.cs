/*
 * Exercises the shared helpers that need no database: settings read from the registry and from INI
 * and INF files, voice and signature-pad plug-ins loaded by interface from a DLL, reserved voice
 * commands, spell checking, a TCP service proxy, date helpers and the packing of paint bitmaps.
 * xUnit makes a new instance for each test and disposes it afterwards. The constructor points the
 * exe-path registry values and WINDIR at a fresh temp folder, and Dispose puts them back and
 * removes the folder and the test's registry section. This assembly doubles as the plug-in DLL
 * whose path is handed to the loaders. Code that opens message boxes runs through
 * DismissingWindows so the test does not block on them.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Windows.Forms;
using BRIVINO.Interfaces.Voice;
using MELSADEX.MELSADEXTo3rdParty.Interfaces.Signature;
using Microsoft.Win32;
using Rallato.Common.Mouth;
using Rallato.Shared.Nondb;
using Rallato.Shared.Nondb.PaintType;
using Xunit;

namespace Pms.Tests
{
    /// <summary>A voice provider and a signature pad as a plug-in DLL (this one) would hold them.</summary>
    public class SampleVoiceProvider : IVoiceProvider01
    {
        bool _init;
        public void CloseVoice() { _init = false; }
        public void InitializeVoice(string AppName, System.ComponentModel.ISynchronizeInvoke WindowsForm) { _init = true; }
        /// <summary>
        /// Gives no voice object; the tests use only the init state and the version.
        /// </summary>
        public ISendToVoice Voice { get { return null; } }
        public bool VoiceIsInitialized() { return _init; }
        public bool ActivateWindow(IntPtr HWnd) { return _init; }
        public bool SupportVoiceProInterface01() { return true; }
        public string GetVoiceProVersion() { return "5.1.0.7"; }
        public void GetVoiceProVersion(out int a, out int b, out int c, out int d) { a = 5; b = 1; c = 0; d = 7; }
    }

    /// <summary>
    /// Adds no members; the signature test checks only that the loader creates this type from the
    /// DLL.
    /// </summary>
    public class SamplePad : IESignatureDevice { }

    [ServiceContract]
    public interface IEchoService { [OperationContract] string Echo(string text); }

    /// <summary>
    /// Echo("tooth") gives "echo tooth", as the proxy test expects.
    /// </summary>
    public class EchoService : IEchoService { public string Echo(string text) { return "echo " + text; } }

    public class RallatoSharedNondbTests : IDisposable
    {
        /// <summary>
        /// Registry path under which test sections are written in both the user and the machine
        /// hive; Dispose removes the test's section under both.
        /// </summary>
        const string PelneroKey = @"Software\Pelnero Dental Systems, Inc.\Pelnero\";
        /// <summary>
        /// A new folder per test instance, named with a GUID in "N" form (32 hex digits). The
        /// trailing slash lets paths be built by plain concatenation, as in _dir +
        /// "VoicePro/Vocab".
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pms004-" + Guid.NewGuid().ToString("N")) + "/";
        /// <summary>
        /// Unique per instance, so the test's keys and INI sections cannot meet real settings or
        /// those of other runs.
        /// </summary>
        readonly string _section = "Test" + Guid.NewGuid().ToString("N");
        // Windows registry value names ignore case, Mono's don't: the files read both spellings.
        static readonly string[] ExePathNames = { "ExePath", "EXEPATH" };
        /// <summary>
        /// Prior values of the two spellings. Null means the value was absent, so Dispose deletes
        /// it instead of restoring it.
        /// </summary>
        readonly string[] _oldExePaths = new string[2];
        readonly string _oldWinDir = Environment.GetEnvironmentVariable("WINDIR");

        public RallatoSharedNondbTests()
        {
            Directory.CreateDirectory(_dir);
            // The host's exe folder (registry) and the Windows folder holding PELNERO.INI / PELNERO.INF.
            for (int i = 0; i < 2; i++)
            {
                _oldExePaths[i] = RegFuncs.GetAppSettingsString("General", ExePathNames[i], null);
                RegFuncs.WriteAppSettings("General", ExePathNames[i], _dir);
            }
            Environment.SetEnvironmentVariable("WINDIR", _dir);
        }

        public void Dispose()
        {
            for (int i = 0; i < 2; i++)
                if (_oldExePaths[i] != null) RegFuncs.WriteAppSettings("General", ExePathNames[i], _oldExePaths[i]);
                else RegFuncs.DeleteRegistryObject("General", ExePathNames[i]);
            Registry.CurrentUser.DeleteSubKeyTree(PelneroKey + _section, false);
            Registry.LocalMachine.DeleteSubKeyTree(PelneroKey + _section, false);
            Environment.SetEnvironmentVariable("WINDIR", _oldWinDir);
            Directory.Delete(_dir, true);
        }

        /// <summary>Runs action, closing each window it opens (message boxes); returns their captions.</summary>
        static List<string> DismissingWindows(Action action)
        {
            var captions = new List<string>();
            // A Windows Forms timer ticks through the message loop, which keeps running inside a
            // modal dialog. The tick therefore fires, every 100 ms, while the action is still
            // blocked on the box.
            var timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                // OpenForms is copied first because closing a form removes it from that collection
                // during the loop.
                foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
                    if (f.Modal) { captions.Add(f.Text); f.Close(); }
            };
            timer.Start();
            try { action(); } finally { timer.Stop(); timer.Dispose(); }
            return captions;
        }

        [Fact]
        public void SettingsComeFromUserRegistryThenMachineRegistryThenIniAndInf()
        {
            // The new section has nothing in the registry, so the read finds the INI value. A
            // missing key yields the given default, whether read as text or as an unsigned int
            // (7u), and "1" reads as true.
            Assert.Equal(1, RegFuncs.WriteIniString(_section, "Color", "blue", "PELNERO.INI"));
            Assert.Equal("blue", RegFuncs.GetAppSettingsString(_section, "Color", "none"));
            Assert.Equal("none", RegFuncs.GetAppSettingsString(_section, "Size", "none"));
            Assert.Equal(7u, RegFuncs.GetAppSettingsInt(_section, "Size", 7));
            RegFuncs.WriteIniString(_section, "On", "1", "PELNERO.INI");
            Assert.True(RegFuncs.GetAppSettingsBool(_section, "On", false));

            // "green" is written with the extra true argument, then the plain write of "red" wins.
            // Deleting the plain value brings "green" back, so the two writes land in different
            // places that are read in order.
            RegFuncs.WriteAppSettings(_section, "Color", "green", true);
            Assert.Equal("green", RegFuncs.GetAppSettingsString(_section, "Color", "none"));
            RegFuncs.WriteAppSettings(_section, "Color", "red");
            Assert.Equal("red", RegFuncs.GetAppSettingsString(_section, "Color", "none"));
            RegFuncs.DeleteRegistryObject(_section, "Color");
            Assert.Equal("green", RegFuncs.GetAppSettingsString(_section, "Color", "none"));
            // The key is nested so that DeleteSubKeyTree must remove Old together with its child;
            // the check looks straight into the user hive.
            RegFuncs.WriteAppSettings(_section + @"\Old\Child", "Color", "grey");
            RegFuncs.DeleteSubKeyTree(_section, "Old");
            Assert.Null(Registry.CurrentUser.OpenSubKey(PelneroKey + _section + @"\Old"));

            // INF values go to the INF file in the temp folder that WINDIR now names. A missing
            // key ("5") gives the default, and TutorMode 1 turns InTutorMode on.
            RegFuncs.WriteInfValue("General", "4", "Appt");
            RegFuncs.WriteInfValue("General", "TutorMode", 1);
            RegFuncs.WriteInfString("Paths", "Export", _dir + "exports/");
            Assert.Equal("Appt", RegFuncs.GetInfString("General", "4", "ApptBook"));
            Assert.Equal("ApptBook", RegFuncs.GetInfStringSize("General", "5", "ApptBook", 10));
            Assert.Equal(1, RegFuncs.ReadInfInt("General", "TutorMode", 0));
            Assert.True(RegFuncs.InTutorMode());
            Assert.Equal(_dir + "exports/", RegFuncs.GetExportsPath());
            Assert.Contains("[General]", File.ReadAllText(_dir + "PELNERO.INF"));
        }

        [Fact]
        public void VoiceProviderIsLoadedFromDllByInterface()
        {
            string dll = typeof(SampleVoiceProvider).Assembly.Location;
            // The loader gets this assembly's path and finds SampleVoiceProvider by its interface;
            // a path with no file gives null instead of an exception.
            IVoiceProvider provider = VoiceDynLoad.CreateVoiceProviderInstance(dll);
            Assert.IsType<SampleVoiceProvider>(provider);
            Assert.Null(VoiceDynLoad.CreateVoiceProviderInstance(_dir + "missing.dll"));

            Assert.Equal("0.0.0.0", VoiceDynLoad.vp.GetVoiceProVersion());
            VoiceDynLoad.InjectVoiceProvider((IVoiceProvider01)provider);
            VoiceDynLoad.vp.InitializeVoice("Chart", null);
            Assert.True(VoiceDynLoad.vp.VoiceIsInitialized());
            Assert.Equal("5.1.0.7", VoiceDynLoad.vp.GetVoiceProVersion());
            // vp is static and shared by every test in the process, so null is injected again once
            // the checks are done.
            VoiceDynLoad.InjectVoiceProvider(null);

            // With no provider DLL in <ExePath>VoicePro\ the passthrough stays empty.
            var passthrough = new PassthroughVoiceProvider();
            Assert.False(passthrough.SupportVoiceProInterface01());
            // Without a provider, Speak returns HSPVOICE_NOT_INSTALLED as its int code.
            Assert.Equal((int)HSPVOICEERRORS.HSPVOICE_NOT_INSTALLED, passthrough.Voice.Speak("hello"));
        }

        [Fact]
        public void SignaturePadIsRegisteredSelectedAndLoaded()
        {
            string devices = @"SOFTWARE\MELSADEX\Signature\Devices\";
            string id = "pad" + _section.ToLowerInvariant();   // Mono's registry keeps key names in lower case
            string dll = typeof(SamplePad).Assembly.Location;
            // The current selection is saved and put back in finally, and the test's device key is
            // removed there too, so the registry ends as it began.
            string oldSelected = SignatureDevice.GetCurrentSigningDeviceId();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(devices + id))
            {
                key.SetValue("Desc", "Test pad");
                key.SetValue("DLL", dll);
            }
            try
            {
                SignatureDevice.SetCurrentSigningDevice(id);
                Assert.Equal(id, SignatureDevice.GetCurrentSigningDeviceId());
                Assert.Contains(SignatureDevice.GetRegisteredDevices(), d => d.DeviceId == id && d.Description == "Test pad");
                string path = SignatureDevice.GetSigningDeviceDllPath(SignatureDevice.GetCurrentSigningDeviceId());
                Assert.Equal(dll, path);
                Assert.IsType<SamplePad>(SignatureDevice.CreateDeviceInstance(path));
                // An unknown id yields an empty string, not null.
                Assert.Equal(string.Empty, SignatureDevice.GetSigningDeviceDllPath("NoSuch" + id));
            }
            finally
            {
                SignatureDevice.SetCurrentSigningDevice(oldSelected);
                Registry.LocalMachine.DeleteSubKeyTree(devices + id);
            }
        }

        [Fact]
        public void ReservedVoiceCommandsAreGlobalOrPerContext()
        {
            // Placed under <ExePath>VoicePro/Vocab, which the constructor pointed at the temp
            // folder. Global lists commands reserved in every context; Chart_Tab lists those
            // reserved only there.
            Directory.CreateDirectory(_dir + "VoicePro/Vocab");
            File.WriteAllText(_dir + "VoicePro/Vocab/ReservedCommands.xml",
                "<Vocab><Global><Reserved>Next Tooth</Reserved></Global><Chart_Tab><Reserved>Open Chart</Reserved></Chart_Tab></Vocab>");

            bool reserved = false;
            // Matching ignores case and surrounding spaces (" open chart " hits "Open Chart"), and
            // a hit opens one message box whose caption is checked.
            var shown = DismissingWindows(() => reserved = ReservedVoiceCommandList.IsReserved("Chart_Tab", " open chart "));
            Assert.True(reserved);
            Assert.Equal(new[] { "Pelnero Dental Systems" }, shown);
            // Misses run without DismissingWindows, so they must open no modal window or the test
            // would hang.
            Assert.False(ReservedVoiceCommandList.IsReserved("Chart_Tab", "Close Chart"));
            // "Next Tooth" is global and so counts under Ledger too, while Chart_Tab's "Open
            // Chart" does not.
            DismissingWindows(() => reserved = ReservedVoiceCommandList.IsReserved("Ledger", "Next Tooth"));
            Assert.True(reserved);
            Assert.False(ReservedVoiceCommandList.IsReserved("Ledger", "Open Chart"));

            int pos = 0;
            // In "Next-Tooth 2" the reported index 11 is the digit 2. Neither the hyphen (index 4)
            // nor the space (index 10) counts, as the hyphen-only string that follows also shows
            // by giving false.
            DismissingWindows(() => reserved = ReservedVoiceCommandList.FindSpecialChar("Next-Tooth 2", out pos));
            Assert.True(reserved);
            Assert.Equal(11, pos);
            Assert.False(ReservedVoiceCommandList.FindSpecialChar("Next-Tooth", out pos));
        }

        [Fact]
        public void SpellCheckMarksUnknownWordsAndReportsCompletion()
        {
            // In this text "teh" spans indices 13 to 15 and "tooth" spans 17 to 21. CreateControl
            // gives both controls window handles before those handles are passed on.
            using (var form = new Form())
            using (var box = new RichTextBox { Text = "The crown on teh tooth" })
            {
                form.Controls.Add(box);
                form.CreateControl();
                // Only the handle is given, and the test expects the unknown word in red.
                SpellCheckerFuncs.CheckCtrlBackgroundRecheckAll(box.Handle);
                box.Select(13, 3);
                Assert.Equal(Color.Red.ToArgb(), box.SelectionColor.ToArgb());
                box.Select(17, 5);
                Assert.NotEqual(Color.Red.ToArgb(), box.SelectionColor.ToArgb());

                // Checking the whole control ends with one box captioned "Check Spelling".
                var shown = DismissingWindows(() => SpellCheckerFuncs.CheckControlText(form.Handle, box.Handle));
                Assert.Equal(new[] { "Check Spelling" }, shown);
            }
        }

        [Fact]
        public void TcpProxyCallsLocalService()
        {
            // Binding to port 0 and stopping at once yields a free port for the service host.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var binding = new NetTcpBinding(SecurityMode.None);
            var host = new ServiceHost(typeof(EchoService), new Uri("net.tcp://127.0.0.1:" + port + "/"));
            host.AddServiceEndpoint(typeof(IEchoService), binding, "echo");
            host.Open();
            try
            {
                var proxy = new RallatoTCPProxy<IEchoService>("127.0.0.1", port, "echo");
                // The proxy is valid only between CreateProxy and CloseProxy.
                Assert.False(proxy.ProxyIsValid);
                proxy.CreateProxy();
                Assert.True(proxy.ProxyIsValid);
                Assert.Equal("echo tooth", proxy.Proxy.Echo("tooth"));
                proxy.CloseProxy();
                Assert.False(proxy.ProxyIsValid);
            }
            finally
            {
                host.Close();
            }
        }

        [Fact]
        public void DateHelpers()
        {
            // Times use 12-hour form with lower-case am/pm and no leading zero: 13:05 gives
            // "1:05pm", and hour 0 shows as 12.
            Assert.Equal("1:05pm", DateUtilities.TimeSpanToString(new TimeSpan(13, 5, 0)));
            Assert.Equal("12:07am", DateUtilities.TimeSpanToString(new TimeSpan(0, 7, 0)));
            Assert.Equal("11:30am", DateUtilities.TimeSpanToString(new TimeSpan(11, 30, 0)));
            int y, m, d;
            // The later date comes first. From 2020-01-31, one year on is 2021-01-31, one month on
            // lands at the end of February, and one day more is 2021-03-01, hence 1, 1, 1.
            DateUtilities.DateTimeDifference(new DateTime(2021, 3, 1), new DateTime(2020, 1, 31), out y, out m, out d);
            Assert.Equal(new[] { 1, 1, 1 }, new[] { y, m, d });
            // A date as early as 1750 formats as an empty string, and text that is not a date
            // comes back unchanged from ConvertTo2DigitDate.
            Assert.Equal("", DateUtilities.DateToString(new DateTime(1750, 1, 1), "yyyy"));
            Assert.Equal("2024-02-29", DateUtilities.DateToString(new DateTime(2024, 2, 29), "yyyy-MM-dd"));
            Assert.Equal("not a date", DateUtilities.ConvertTo2DigitDate("not a date"));
        }

        /// <summary>
        /// Writes a 4×4 PNG filled with one colour; padTo &gt; 0 then stretches the file to exactly
        /// that many bytes.
        /// </summary>
        static void Png(string file, Color color, int padTo = 0)
        {
            using (var bmp = new Bitmap(4, 4))
            {
                using (var g = Graphics.FromImage(bmp)) g.Clear(color);
                bmp.Save(file, ImageFormat.Png);
            }
            if (padTo > 0)
                using (var fs = new FileStream(file, FileMode.Open)) fs.SetLength(padTo);
        }

        /// <summary>
        /// Reads pixel (1,1) of the bitmap stored for the tooth, paint type and surfaces; the file
        /// name returned by ref is not needed here.
        /// </summary>
        int PixelOf(short tooth, int paintType, EPaint2DSurfMaskFlags mask)
        {
            string file = null;
            using (Bitmap bmp = PaintTypeUtility.Instance.ReadData(tooth, paintType, mask, 0, 0, ref file))
                return bmp.GetPixel(1, 1).ToArgb();
        }

        [Fact]
        public void PaintBitmapsArePackedFromFolderAndReadBackByToothPaintTypeAndSurfaces()
        {
            new TeethCodes().Save();
            new PaintTypeCodes().Save();
            new MODCodes().Save();
            string src = _dir + "AllPaintTypes/";
            Directory.CreateDirectory(src);
            // Each file name gives tooth group, paint type and surfaces, separated by commas. The
            // reads below find the files by tooth number, paint type number and surface flags.
            Png(src + "PERM_BACK,CROWNSOLID,MOD.png", Color.Red, 1000);   // exactly a band edge
            Png(src + "PERM_FRONT,CROWNSOLID,MOD.png", Color.Lime);
            Png(src + "PERM_LOWER,CROWNSOLID,MOD.png", Color.Blue);
            Png(src + "PERM_BACK_SOLID,SURFACERESTORATION,DL-O.png", Color.Yellow);
            Png(src + "PERM_LEFT,SEALANT,O.png", Color.Cyan);
            PaintTypeUtility.Instance.WriteAllData(src);

            var mod = EPaint2DSurfMaskFlags.paint2dsrMesial | EPaint2DSurfMaskFlags.paint2dsrOcclusal | EPaint2DSurfMaskFlags.paint2dsrDistal;
            // Teeth 3 and 18 both reach the PERM_BACK file, 8 the PERM_FRONT one and 17 the
            // PERM_LOWER one; these assertions tie paint type 7 to the CROWNSOLID files.
            Assert.Equal(Color.Red.ToArgb(), PixelOf(3, 7, mod));
            Assert.Equal(Color.Red.ToArgb(), PixelOf(18, 7, mod));
            Assert.Equal(Color.Lime.ToArgb(), PixelOf(8, 7, mod));
            Assert.Equal(Color.Blue.ToArgb(), PixelOf(17, 7, mod));
            Assert.Equal(Color.Cyan.ToArgb(), PixelOf(2, 6, EPaint2DSurfMaskFlags.paint2dsrOcclusal));
            string none = null;
            // Paint type 8 has no file, so ReadData throws a plain Exception with the message
            // "data not found".
            var ex = Assert.Throws<Exception>(() => PaintTypeUtility.Instance.ReadData(3, 8, mod, 0, 0, ref none));
            Assert.Equal("data not found", ex.Message);

            // The two mask arguments, distal|lingual and occlusal, match the two surface groups of
            // the "DL-O" file, giving its yellow.
            using (var rec = new Paint3dRecord(14, 40, (short)(EPaint2DSurfMaskFlags.paint2dsrDistal | EPaint2DSurfMaskFlags.paint2dsrLingual), (short)EPaint2DSurfMaskFlags.paint2dsrOcclusal, 0, 1))
            {
                Assert.True(rec.Success);
                Assert.Equal(Color.Yellow.ToArgb(), rec.Data.GetPixel(0, 0).ToArgb());
                // The record writes its bitmap to a file that Dispose deletes. The using block
                // disposes it a second time, so Dispose must bear a repeated call.
                Assert.True(File.Exists(rec.File));
                string file = rec.File;
                rec.Dispose();
                Assert.False(File.Exists(file));
            }
            // With no file for paint type 41 the record reports failure instead of throwing.
            Assert.False(new Paint3dRecord(14, 41, 0, 0, 0, 1).Success);
        }
    }
}
