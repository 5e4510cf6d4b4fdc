/*
 * Drives Form1 as a user would through the Window base, which gives each test a newly opened form.
 * Show opens the tabs holding a control, and Answer clicks through the dialogs a click raises.
 * Each test then checks text boxes, the calibration and working memory images, or the meter's
 * calibration memory.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using NUnit.Framework;

namespace _022121_00_R10_00.Tests
{
    public class Form1Tests : Window
    {
        // The stand-in meter's own calibration memory.
        [DllImport("libhidstub.so")]
        static extern void hidstub_read_cal(byte[] cal);

        [Test]
        public void CalibrationWrittenReachesTheMeter()
        {
            // Box 12 is stored as a float at byte 4 * 12 = 48, where the assertion reads it back;
            // the serial number box is expected at byte 252, the first byte after the 63 four-byte
            // values.
            F.TB_Cal_12.Text = "1.5";
            F.TB_Cal_M_SN1.Text = "7";
            // The timer types the given text into each modal dialog's editable boxes, then clicks
            // its OK.
            Answer(() => { Show(F.CtrlB_Cal_WriteCal); F.CtrlB_Cal_WriteCal.PerformClick(); }, "OK", "CHANGE_ME_PASSWORD");
            var cal = new byte[256];
            hidstub_read_cal(cal);
            Assert.AreEqual(1.5f, BitConverter.ToSingle(cal, 48));
            Assert.AreEqual(7, cal[252]);
            Assert.IsTrue(F.CtrlB_Cal_Ram2Rom.Enabled);
        }

        [Test]
        public void CalibrationFileStoredAndLoadedBack()
        {
            // A new, empty folder that is not the default one.
            string dir = Path.Combine(Path.GetTempPath(), "EmptyCalFolder");
            // Deleting the folder first keeps it empty even when an earlier run left a file in it.
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
            string path = Path.Combine(Directory.CreateDirectory(dir).FullName, "cal.caldata");
            F.DevCalImage[0] = 0;
            // 2.25 goes into the four bytes of value 12, so after loading it back it should appear
            // in TB_Cal_12.
            Array.Copy(BitConverter.GetBytes(2.25f), 0, F.DevCalImage, 48, 4);
            // Two timers run at once: the inner one answers a question with No, and the outer one
            // types the path into the save dialog and clicks Save.
            Answer(() => Answer(() => { Show(F.CtrlB_Cal_StoreCal); F.CtrlB_Cal_StoreCal.PerformClick(); }, "No"), "Save", path);
            F.TB_Cal_12.Text = "0";
            Array.Clear(F.DevCalImage, 0, 256);
            Answer(() => Answer(() => { Show(F.CtrlB_Cal_LoadCal); F.CtrlB_Cal_LoadCal.PerformClick(); }, "No"), "Open", path);
            Assert.AreEqual("2.25", F.TB_Cal_12.Text);
            // A header and one number is not a valid calibration file, so the load is expected to
            // raise an error answered with OK and to change neither the image nor the box.
            File.WriteAllLines(path, new[] { "header", "999" });
            F.DevCalImage[5] = 9;
            Answer(() => Answer(() => Answer(() => { Show(F.CtrlB_Cal_LoadCal); F.CtrlB_Cal_LoadCal.PerformClick(); }, "OK"), "No"), "Open", path);
            Assert.AreEqual(9, F.DevCalImage[5]);
            Assert.AreEqual("2.25", F.TB_Cal_12.Text);
        }

        [Test]
        public void ModeChangeRestoresThatModesDefaults()
        {
            F.TB_Disp_Message.Text = "XXXX";
            Answer(() => F.APM_M2_RB_Mode_AM.Checked = true, "Yes");
            Assert.AreEqual("I  %", F.TB_Disp_Message.Text);
            Assert.IsTrue(F.APM_M2_GB_ExtCT.Enabled);
            Assert.IsFalse(F.APM_M2_GB_ExtPT.Enabled);
        }

        [Test]
        public void EachAlarmTabKeepsItsValues()
        {
            F.TextBox6.Text = "80";
            F.TC_Alm.SelectedIndex = 1;
            F.TextBox8.Text = "60";
            F.TC_Alm.SelectedIndex = 0;
            Assert.AreEqual("80", F.TextBox6.Text);
            F.TC_Alm.SelectedIndex = 1;
            Assert.AreEqual("60", F.TextBox8.Text);
        }

        [Test]
        public void MessageEditedInEditMessReachesTheImage()
        {
            // The button opens the message editor, and MyProject.Forms.EditMess returns that same
            // instance while it is not disposed, so the test types into the open editor.
            Show(F.TextDefBut); F.TextDefBut.PerformClick();
            var edit = My.MyProject.Forms.EditMess;
            edit.Controls.OfType<TextBox>().First().Text = "AB C";
            Assert.AreEqual("AB C", F.TB_Disp_Message.Text);
            // The edited text is expected both in the message box and in the working image, where
            // 'C', the fourth character, sits at byte 19.
            Assert.AreEqual((byte)'C', F.DevMemImgWorking[19]);
        }

        [Test]
        public void ModbusTabRunsTheTimerOnlyWhileOpen()
        {
            // A nonzero TimerMode shows that opening the tab resets it, and DoEvents lets the tab
            // change events run before the checks.
            F.TimerMode = 5;
            var tabs = (TabControl)F.TabPageModbusReg.Parent;
            tabs.SelectedTab = F.TabPageModbusReg;
            Application.DoEvents();
            Assert.AreEqual(0, F.TimerMode);
            Assert.IsTrue(F.Timer_BarGraph.Enabled);
            tabs.SelectedIndex = 0;
            Application.DoEvents();
            Assert.IsFalse(F.Timer_BarGraph.Enabled);
        }

        [Test]
        public void QuickSetupSetsTheScaleAndBarGraph()
        {
            Answer(() => { Show(F.APM_Micro_CtrlB_QS_Uni_V); F.APM_Micro_CtrlB_QS_Uni_V.PerformClick(); }, "No");
            Assert.IsTrue(F.RB_Scale_Lin.Checked);
            Assert.AreEqual(2, F.Track_Scale_NoDataPnts.Value);
            Assert.AreEqual("100", F.TB_BarGraph_BGS_Disp_Max.Text);
        }

        [Test]
        public void ResponseTrackShowsSecondsAndMinutes()
        {
            F.Track_Resp_Peak.Value = 1;
            Assert.AreEqual("2.0 Sec", F.LB_Resp_Peak_Value.Text);
            F.Track_Resp_Peak.Value = 6;
            Assert.AreEqual("2.1 Min", F.LB_Resp_Peak_Value.Text);
            F.TrackBar7.Value = 3;
            // Setting Value does not raise Scroll, so the protected OnScroll is called by
            // reflection to make the label update.
            typeof(TrackBar).GetMethod("OnScroll", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(F.TrackBar7, new object[] { EventArgs.Empty });
            Assert.AreEqual("14 Sec", F.TrackBar7Label.Text);
        }

        [Test]
        public void AlarmEnableAndOutputTypeEnableTheirGroups()
        {
            F.RB_Alm_S_Enable.Checked = true;
            Assert.IsTrue(F.GB_Alm_T.Enabled);
            F.RB_Outputs_Type_1_Ana.Checked = true;
            Assert.IsTrue(F.GB_Outputs_Range_1.Enabled);
            Assert.AreEqual("OP1 unavailable, set as analogue", F.CB_Alm_A_OP_1_Enab.Text);
        }

        [Test]
        public void BarGraphPreviewLabelsFollowPercentAndCentre()
        {
            F.CB_BarGraph_BGS_Percent.Checked = true;
            // Percent mode is expected to label the three-quarter mark 75 with a leading space,
            // and centring makes the quarter mark -50.
            Assert.AreEqual(" 75", F.LB_BarGraph_BGS_Bar_3_4.Text);
            F.CB_BarGraph_BGS_Centre.Checked = true;
            Assert.AreEqual("-50", F.LB_BarGraph_BGS_Bar_1_4.Text);
        }

        [Test]
        public void ScalingChoiceEnablesItsPanelAndResetLeavesTwoPoints()
        {
            // Show first selects the tabs holding the panel, because Visible reads false for a
            // control whose parent is hidden.
            Show(F.Panel_Scale_SO);
            F.RB_Scale_SO.Checked = true;
            Assert.IsTrue(F.Panel_Scale_SO.Enabled);
            Assert.IsFalse(F.Panel_Scale_Lin_Graph.Visible);
            F.RB_Scale_Lin.Checked = true;
            Assert.IsTrue(F.Panel_Scale_Lin_Graph.Visible);
            // Five points are set first, so the reset has to bring the count back to two and hide
            // the third point's input box.
            F.Track_Scale_NoDataPnts.Value = 5;
            Show(F.CtrlB_Scale_Lin_Reset);
            F.CtrlB_Scale_Lin_Reset.PerformClick();
            Assert.AreEqual(2, F.Track_Scale_NoDataPnts.Value);
            Assert.AreEqual("100", F.Lin_Out_1.Text);
            Assert.IsFalse(F.Lin_In_2.Visible);
        }

        [Test]
        public void LinearGraphDrawsTheRisingTable()
        {
            Show(F.Panel_Scale_Lin_Graph);
            F.RB_Scale_Lin.Checked = true;
            F.Track_Scale_NoDataPnts.Value = 2;
            F.Lin_In_0.Text = "0"; F.Lin_Out_0.Text = "0";
            F.Lin_In_1.Text = "10"; F.Lin_Out_1.Text = "100";
            // A table rising from 0 to 100 puts dark pixels in the top quarter of the graph, while
            // a flat table at 0 does not.
            Assert.IsTrue(DarkInTopQuarter());
            F.Lin_Out_1.Text = "0";
            Assert.IsFalse(DarkInTopQuarter());
            // Equal inputs set outside linear mode are not validated, so the graph gets them.
            F.RB_Scale_None.Checked = true;
            F.Lin_In_1.Text = "0"; F.Lin_Out_1.Text = "100";
            F.RB_Scale_Lin.Checked = true;
            Assert.IsFalse(DarkInTopQuarter());
        }

        /// <summary>
        /// Renders the panel into a bitmap of its own size, then scans rows from 3 up to a quarter
        /// of the height inside a three-pixel side margin. For a 200-pixel-high panel that is rows
        /// 3 to 49. It returns true at the first pixel with brightness under 0.5.
        /// </summary>
        bool DarkInTopQuarter()
        {
            var P = F.Panel_Scale_Lin_Graph;
            using (var B = new System.Drawing.Bitmap(P.Width, P.Height))
            {
                P.DrawToBitmap(B, new System.Drawing.Rectangle(0, 0, P.Width, P.Height));
                for (int y = 3; y < P.Height / 4; y++)
                    for (int x = 3; x < P.Width - 3; x++)
                        if (B.GetPixel(x, y).GetBrightness() < 0.5f)
                            return true;
            }
            return false;
        }
    }
}
