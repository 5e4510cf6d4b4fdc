/*
 * Checks Form1's handling of the meter connection and the configuration menu, each test on a form
 * newly opened by the Window base. The tests cover the identity listed at start-up and the status
 * after device removal and arrival messages sent straight to WndProc. They also cover
 * configuration files that are saved, loaded and rejected.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using NUnit.Framework;

namespace _022121_00_R10_00.Tests
{
    public class StartTests : Window
    {
        [Test]
        public void StartFindsTheMeterAndListsItsIdentity()
        {
            // The meter is expected to be found during the form's start-up, before any test step
            // runs.
            Assert.AreEqual("Connected", F.ToolStripStatusLabel2.Text);
            var lines = F.lstResults.Items.Cast<object>().Select(o => o.ToString()).ToList();
            Assert.That(lines, Has.Some.StartWith("  Firmware = 022173-01"));
            Assert.IsTrue(F.SaveToolStripMenuItem1.Enabled);
        }

        [Test]
        public void MeterUnpluggedAndPluggedBackShowsItsState()
        {
            Environment.SetEnvironmentVariable("HIDSTUB_NO_METER", "1");
            try
            {
                // The removal notice Windows sends: a device interface header and the meter's path.
                byte[] name = Marshal.SystemDefaultCharSize == 1 ? Encoding.ASCII.GetBytes(F.ApmDevicePathName) : Encoding.Unicode.GetBytes(F.ApmDevicePathName);
                // The block is zeroed because AllocHGlobal does not clear it, which leaves the
                // class GUID zero and the copied path followed by zeros.
                IntPtr notice = Marshal.AllocHGlobal(1024);
                Marshal.Copy(new byte[1024], 0, notice, 1024);
                Marshal.WriteInt32(notice, 0, 32 + 2 * F.ApmDevicePathName.Length);
                Marshal.WriteInt32(notice, 4, 5);
                // Following the DEV_BROADCAST_DEVICEINTERFACE layout, the size goes at 0 and
                // device type 5 at 4, then a reserved word and a 16-byte GUID, so the name starts
                // at 4 + 4 + 4 + 16 = 28.
                Marshal.Copy(name, 0, notice + 28, name.Length);
                var wndProc = typeof(Form1).GetMethod("WndProc", BindingFlags.NonPublic | BindingFlags.Instance);
                // 0x219 is WM_DEVICECHANGE; wParam 0x8004 reports removal complete, and 0x8000
                // below reports arrival.
                wndProc.Invoke(F, new object[] { new Message { Msg = 0x219, WParam = (IntPtr)0x8004, LParam = notice } });
                Assert.AreEqual("Disconnected", F.ToolStripStatusLabel2.Text);
                Assert.IsFalse(F.SaveToolStripMenuItem1.Enabled);
                // The variable stays set while the removal is handled and is cleared before the
                // arrival, and the finally clears it again if an assertion fails.
                Environment.SetEnvironmentVariable("HIDSTUB_NO_METER", null);
                wndProc.Invoke(F, new object[] { new Message { Msg = 0x219, WParam = (IntPtr)0x8000, LParam = notice } });
                Assert.AreEqual("Connected", F.ToolStripStatusLabel2.Text);
                Marshal.FreeHGlobal(notice);
            }
            finally { Environment.SetEnvironmentVariable("HIDSTUB_NO_METER", null); }
        }

        [Test]
        public void ConfigurationSavedAndLoadedThroughTheMenu()
        {
            // TempFile deletes any earlier file of this name, so File.Exists shows that the save
            // wrote it.
            string path = TempFile(".cfg");
            F.TextBox9.Text = "12.5";
            Answer(() => F.SaveToolStripMenuItem1.PerformClick(), "Save", path);
            Assert.IsTrue(File.Exists(path));
            F.TextBox9.Text = "0";
            Answer(() => F.LoadToolStripMenuItem.PerformClick(), "Open", path);
            Assert.AreEqual("12.5", F.TextBox9.Text);
        }

        [Test]
        public void BadConfigurationFileLeavesTheImage()
        {
            string path = TempFile(".cfg");
            File.WriteAllLines(path, new[] { "header", "1", "999" });
            // A copy is taken so that the image after the failed load can be compared byte by
            // byte.
            var before = (byte[])F.DevMemImgWorking.Clone();
            Answer(() => Answer(() => F.LoadToolStripMenuItem.PerformClick(), "OK"), "Open", path);
            CollectionAssert.AreEqual(before, F.DevMemImgWorking);
        }
    }
}
