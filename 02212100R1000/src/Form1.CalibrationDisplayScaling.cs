/*
 * Handles the calibration and display set-up controls on the main form. Calibration is written to
 * a connected unit as a 256-byte image, sent in eight 32-byte USB pages, and can also be saved to
 * or loaded from .caldata files. The bar-graph preview, the alarm tab switch and the scaling
 * controls redraw or move form state as their controls change. The alarm tab handler depends on
 * the shared AlarmNumber field to know which alarm the form currently holds. The linear scaling
 * table shows as many rows as the point-count slider sets, and each edit re-checks that the inputs
 * rise row by row.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace _022121_00_R10_00
{
    // Form1's handlers for calibration (write, store, load), the message editor, the bar-graph
    // preview, the alarm tabs and the scaling choice, point count, checks and reset.
    public partial class Form1 : Form
    {
        private void CtrlB_Cal_WriteCal_Click(object sender, EventArgs e)
        {
            // Layout of each outgoing page: byte 0 is the page's offset into the image, byte 1 is
            // the byte count (32), and bytes 2 to 33 hold the data. That makes 34 bytes, which is
            // the length passed to UsbDataIO.
            byte[] BufferIn = new byte[65];
            byte[] BufferOut = null;
            byte ByteLoop;
            ushort PageLoop;
            if (!ApmDeviceDetected)
            {
                Interaction.MsgBox(BrandProdCodeName + " unit not connected, Calibration data not written", MsgBoxStyle.OkOnly, "Error");
            }
            else if (this.CalPasswordEntered || Operators.CompareString(Interaction.InputBox("Password", "Password"), "CHANGE_ME_PASSWORD", false) == 0)
            {
                this.CalPasswordEntered = true;
                // Nine spaces are appended before taking the first nine characters. This gives a
                // full nine-character code even when the firmware string is short. For example,
                // "022173-01" followed by a revision suffix becomes "022173-01".
                switch (Strings.Mid(ApmDeviceProductFirmware + "         ", 1, 9))
                {
                    case "022173-01":
                    case "022173-02":
                    case "022173-03":
                    case "022173-10":
                    case "022173-14":
                    case "022173-15":
                        // Runs only for the six listed firmware codes. It runs before the serial
                        // bytes are stored and before the image is sent.
                        GALLENEX_M2.GALLENEX_M2_Save_Cal();
                        break;
                }
                // The four serial-number boxes fill the last four bytes (252 to 255) of the image.
                // Math.Round uses banker's rounding, so 2.5 becomes 2. The checked cast throws
                // OverflowException for any rounded value outside 0 to 255, and nothing has been
                // sent when that happens.
                DevCalImage[252] = checked((byte)Math.Round(Functions.CDbl_Chk(this.TB_Cal_M_SN1.Text)));
                DevCalImage[253] = checked((byte)Math.Round(Functions.CDbl_Chk(this.TB_Cal_M_SN2.Text)));
                DevCalImage[254] = checked((byte)Math.Round(Functions.CDbl_Chk(this.TB_Cal_M_SN3.Text)));
                DevCalImage[255] = checked((byte)Math.Round(Functions.CDbl_Chk(this.TB_Cal_M_SN4.Text)));
                // PageLoop steps 0, 32, ..., 224, giving eight pages. After 224 it becomes 256,
                // which ends the loop. A ushort is used so that 256 does not wrap to 0.
                PageLoop = 0;
                do
                {
                    BufferIn[0] = (byte)PageLoop;
                    BufferIn[1] = 32;
                    ByteLoop = 0;
                    do
                    {
                        // Copies image bytes PageLoop to PageLoop+31 into buffer positions 2 to
                        // 33.
                        BufferIn[ByteLoop + 2] = DevCalImage[ByteLoop + PageLoop];
                        ByteLoop++;
                    }
                    while (ByteLoop <= 31);
                    BufferOut = Functions.UsbDataIO(133, 34, BufferIn);
                    // The reply's byte 1 must echo command 133. Any other value stops the transfer
                    // with the remaining pages unsent.
                    if (BufferOut[1] != 133)
                    {
                        break;
                    }
                    PageLoop += 32;
                }
                while (PageLoop <= 255);
                // Re-tests the last reply, so the error shows both when a page failed and when the
                // loop was left early.
                if (BufferOut[1] != 133)
                {
                    Interaction.MsgBox("Send " + BrandProdCodeName + " Configuration Failed", MsgBoxStyle.OkOnly, "Error");
                }
                else
                {
                    // Ram2Rom becomes clickable only after all eight pages were acknowledged.
                    this.CtrlB_Cal_Ram2Rom.Enabled = true;
                }
            }
        }

        private void CtrlB_Cal_Ram2Rom_Click(object sender, EventArgs e)
        {
            // Reports when no unit is connected; the Ram 2 Rom action itself is not carried out
            // here.
            if (!ApmDeviceDetected)
            {
                Interaction.MsgBox(BrandProdCodeName + " unit not connected, Ram 2 Rom not actioned", MsgBoxStyle.OkOnly, "Error");
            }
            else
            {
                Interaction.MsgBox("Function not yet implimented in firmware", MsgBoxStyle.OkOnly, "Error");
            }
        }

        private void CtrlB_Cal_StoreCal_Click(object sender, EventArgs e)
        {
            // CheckPathExists is false, so the user may type a folder that does not exist yet.
            // OverwritePrompt asks before replacing an existing file.
            this.SaveFileDialog1.InitialDirectory = DataStoragePath;
            this.SaveFileDialog1.OverwritePrompt = true;
            this.SaveFileDialog1.Filter = "Calibration files (*.caldata)|*.caldata";
            this.SaveFileDialog1.DefaultExt = ".caldata";
            this.SaveFileDialog1.AddExtension = true;
            this.SaveFileDialog1.CheckPathExists = false;
            this.SaveFileDialog1.CheckFileExists = false;
            this.SaveFileDialog1.CreatePrompt = false;
            this.SaveFileDialog1.DereferenceLinks = true;
            this.SaveFileDialog1.SupportMultiDottedExtensions = true;
            this.SaveFileDialog1.ValidateNames = true;
            this.SaveFileDialog1.RestoreDirectory = true;
            if (this.SaveFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // The chosen full name is split into folder and file name, because
                // GoSaveCalibrationData takes them separately.
                string FilePath = Path.GetDirectoryName(this.SaveFileDialog1.FileName);
                string Filename = Path.GetFileName(this.SaveFileDialog1.FileName);
                // Only a folder different from the stored default prompts for an update. A Yes
                // keeps it in memory and also stores it with SaveSetting in the per-user Visual
                // Basic settings, keyed by the assembly's file name.
                if (DataStoragePath != FilePath)
                {
                    if (Interaction.MsgBox("Data Storage location changed, Update Default location", MsgBoxStyle.YesNo, "Confirm") == MsgBoxResult.Yes)
                    {
                        DataStoragePath = FilePath;
                        Interaction.SaveSetting(Path.GetFileName(Assembly.GetExecutingAssembly().GetName().CodeBase), "DataStorage", "Path", DataStoragePath);
                    }
                    // When the folder does not exist yet, MkDir makes it before saving.
                    if (!Directory.Exists(FilePath))
                    {
                        FileSystem.MkDir(FilePath);
                    }
                }
                // The save runs whether or not the user agreed to change the default folder.
                Functions.GoSaveCalibrationData(FilePath, Filename);
            }
        }

        private void CtrlB_Cal_LoadCal_Click(object sender, EventArgs e)
        {
            // CheckFileExists and CheckPathExists are true, so the dialog only returns OK for an
            // existing file.
            this.OpenFileDialog1.InitialDirectory = DataStoragePath;
            this.OpenFileDialog1.Filter = "Calibration files (*.caldata)|*.caldata";
            this.OpenFileDialog1.CheckFileExists = true;
            this.OpenFileDialog1.CheckPathExists = true;
            this.OpenFileDialog1.DefaultExt = ".caldata";
            this.OpenFileDialog1.AddExtension = true;
            this.OpenFileDialog1.DereferenceLinks = true;
            this.OpenFileDialog1.SupportMultiDottedExtensions = true;
            this.OpenFileDialog1.ValidateNames = true;
            this.OpenFileDialog1.RestoreDirectory = true;
            this.OpenFileDialog1.Multiselect = false;
            if (this.OpenFileDialog1.ShowDialog() == DialogResult.OK)
            {
                string FilePath = Path.GetDirectoryName(this.OpenFileDialog1.FileName);
                string Filename = Path.GetFileName(this.OpenFileDialog1.FileName);
                // Uses the same default-folder prompt and SaveSetting key as the save handler, so
                // both dialogs share one remembered folder.
                if (DataStoragePath != FilePath)
                {
                    if (Interaction.MsgBox("Data Storage location changed, Update Default location", MsgBoxStyle.YesNo, "Confirm") == MsgBoxResult.Yes)
                    {
                        DataStoragePath = FilePath;
                        Interaction.SaveSetting(Path.GetFileName(Assembly.GetExecutingAssembly().GetName().CodeBase), "DataStorage", "Path", DataStoragePath);
                    }
                    if (!Directory.Exists(FilePath))
                    {
                        FileSystem.MkDir(FilePath);
                    }
                }
                // Reading and applying the file is left to GoLoadCalibrationData, which receives
                // folder and file name separately.
                Functions.GoLoadCalibrationData(FilePath, Filename);
            }
        }

        private void TextDefBut_Click(object sender, EventArgs e)
        {
            // Shows and focuses the EditMess form first, then hands it the message text box
            // through EditInit.
            My.MyProject.Forms.EditMess.Visible = true;
            My.MyProject.Forms.EditMess.Enabled = true;
            My.MyProject.Forms.EditMess.Focus();
            My.MyProject.Forms.EditMess.EditInit(this.TB_Disp_Message);
        }

        /// <summary>
        /// Rebuilds the bar-graph preview in three stages: scale labels, bar cells, then the peak
        /// options. The same handler serves several check boxes. Every branch leaves the
        /// display-minimum box enabled.
        /// </summary>
        private void CB_Disp_BGS_CheckedChanged(object sender, EventArgs e)
        {
            if (this.CB_BarGraph_BGS_Percent.Checked)
            {
                // Percent mode uses fixed labels. Centre mode reads 100, 50, 0, -50 with a blank
                // bottom; otherwise the labels read 100, 75, 50, 25, 0. The x10 marker is always
                // hidden here.
                if (this.CB_BarGraph_BGS_Centre.Checked)
                {
                    this.LB_BarGraph_BGS_Bar_Top.Text = "100 ";
                    this.LB_BarGraph_BGS_Bar_3_4.Text = " 50";
                    this.LB_BarGraph_BGS_Bar_1_2.Text = "  0";
                    this.LB_BarGraph_BGS_Bar_1_4.Text = "-50";
                    this.LB_BarGraph_BGS_Bar_Bottom.Text = "   ";
                    this.LB_BarGraph_BGS_X10.Visible = false;
                    this.TB_BarGraph_BGS_Disp_Min.Enabled = true;
                }
                else
                {
                    this.LB_BarGraph_BGS_Bar_Top.Text = "100 ";
                    this.LB_BarGraph_BGS_Bar_3_4.Text = " 75";
                    this.LB_BarGraph_BGS_Bar_1_2.Text = " 50";
                    this.LB_BarGraph_BGS_Bar_1_4.Text = " 25";
                    this.LB_BarGraph_BGS_Bar_Bottom.Text = "0  ";
                    this.LB_BarGraph_BGS_X10.Visible = false;
                    this.TB_BarGraph_BGS_Disp_Min.Enabled = true;
                }
            }
            else if (this.CB_BarGraph_BGS_Centre.Checked)
            {
                // FindBestBarText packs all labels into one string from the display max and min.
                // Position 1 is "X" when the x10 marker should show. Positions 2 to 5 hold the top
                // label, and positions 6, 9, 12 and 15 each start a three-character label, so the
                // string needs at least 17 characters.
                string a = Functions.FindBestBarText(Functions.CDbl_Chk(this.TB_BarGraph_BGS_Disp_Max.Text), Functions.CDbl_Chk(this.TB_BarGraph_BGS_Disp_Min.Text));
                this.LB_BarGraph_BGS_Bar_Top.Text = Strings.Mid(a, 2, 4);
                this.LB_BarGraph_BGS_Bar_3_4.Text = Strings.Mid(a, 6, 3);
                this.LB_BarGraph_BGS_Bar_1_2.Text = Strings.Mid(a, 9, 3);
                this.LB_BarGraph_BGS_Bar_1_4.Text = Strings.Mid(a, 12, 3);
                this.LB_BarGraph_BGS_Bar_Bottom.Text = Strings.Mid(a, 15, 3);
                if (Strings.Mid(a, 1, 1) == "X")
                {
                    this.LB_BarGraph_BGS_X10.Visible = true;
                }
                else
                {
                    this.LB_BarGraph_BGS_X10.Visible = false;
                }
                this.TB_BarGraph_BGS_Disp_Min.Enabled = true;
            }
            else
            {
                string b = Functions.FindBestBarText(Functions.CDbl_Chk(this.TB_BarGraph_BGS_Disp_Max.Text), Functions.CDbl_Chk(this.TB_BarGraph_BGS_Disp_Min.Text));
                this.LB_BarGraph_BGS_Bar_Top.Text = Strings.Mid(b, 2, 4);
                this.LB_BarGraph_BGS_Bar_3_4.Text = Strings.Mid(b, 6, 3);
                this.LB_BarGraph_BGS_Bar_1_2.Text = Strings.Mid(b, 9, 3);
                this.LB_BarGraph_BGS_Bar_1_4.Text = Strings.Mid(b, 12, 3);
                this.LB_BarGraph_BGS_Bar_Bottom.Text = Strings.Mid(b, 15, 3);
                if (Strings.Mid(b, 1, 1) == "X")
                {
                    this.LB_BarGraph_BGS_X10.Visible = true;
                }
                else
                {
                    this.LB_BarGraph_BGS_X10.Visible = false;
                }
                this.TB_BarGraph_BGS_Disp_Min.Enabled = true;
            }
            // Centre mode fills cells 10 to 14 black around the middle. Otherwise cells 0 to 8
            // fill from the bottom. When Peak Bar is checked, cell 17 turns black, and in centre
            // mode so does cell 5 below the middle.
            if (this.CB_BarGraph_BGS_Centre.Checked)
            {
                this.BarGraph_20.BackColor = System.Drawing.Color.White;
                this.BarGraph_19.BackColor = System.Drawing.Color.White;
                this.BarGraph_18.BackColor = System.Drawing.Color.White;
                if (this.CB_BarGraph_BGS_Peak_Bar.Checked)
                {
                    this.BarGraph_17.BackColor = System.Drawing.Color.Black;
                }
                else
                {
                    this.BarGraph_17.BackColor = System.Drawing.Color.White;
                }
                this.BarGraph_16.BackColor = System.Drawing.Color.White;
                this.BarGraph_15.BackColor = System.Drawing.Color.White;
                this.BarGraph_14.BackColor = System.Drawing.Color.Black;
                this.BarGraph_13.BackColor = System.Drawing.Color.Black;
                this.BarGraph_12.BackColor = System.Drawing.Color.Black;
                this.BarGraph_11.BackColor = System.Drawing.Color.Black;
                this.BarGraph_10.BackColor = System.Drawing.Color.Black;
                this.BarGraph_9.BackColor = System.Drawing.Color.White;
                this.BarGraph_8.BackColor = System.Drawing.Color.White;
                this.BarGraph_7.BackColor = System.Drawing.Color.White;
                this.BarGraph_6.BackColor = System.Drawing.Color.White;
                if (this.CB_BarGraph_BGS_Peak_Bar.Checked)
                {
                    this.BarGraph_5.BackColor = System.Drawing.Color.Black;
                }
                else
                {
                    this.BarGraph_5.BackColor = System.Drawing.Color.White;
                }
                this.BarGraph_4.BackColor = System.Drawing.Color.White;
                this.BarGraph_3.BackColor = System.Drawing.Color.White;
                this.BarGraph_2.BackColor = System.Drawing.Color.White;
                this.BarGraph_1.BackColor = System.Drawing.Color.White;
                this.BarGraph_0.BackColor = System.Drawing.Color.White;
            }
            else
            {
                this.BarGraph_20.BackColor = System.Drawing.Color.White;
                this.BarGraph_19.BackColor = System.Drawing.Color.White;
                this.BarGraph_18.BackColor = System.Drawing.Color.White;
                if (this.CB_BarGraph_BGS_Peak_Bar.Checked)
                {
                    this.BarGraph_17.BackColor = System.Drawing.Color.Black;
                }
                else
                {
                    this.BarGraph_17.BackColor = System.Drawing.Color.White;
                }
                this.BarGraph_16.BackColor = System.Drawing.Color.White;
                this.BarGraph_15.BackColor = System.Drawing.Color.White;
                this.BarGraph_14.BackColor = System.Drawing.Color.White;
                this.BarGraph_13.BackColor = System.Drawing.Color.White;
                this.BarGraph_12.BackColor = System.Drawing.Color.White;
                this.BarGraph_11.BackColor = System.Drawing.Color.White;
                this.BarGraph_10.BackColor = System.Drawing.Color.White;
                this.BarGraph_9.BackColor = System.Drawing.Color.White;
                this.BarGraph_8.BackColor = System.Drawing.Color.Black;
                this.BarGraph_7.BackColor = System.Drawing.Color.Black;
                this.BarGraph_6.BackColor = System.Drawing.Color.Black;
                this.BarGraph_5.BackColor = System.Drawing.Color.Black;
                this.BarGraph_4.BackColor = System.Drawing.Color.Black;
                this.BarGraph_3.BackColor = System.Drawing.Color.Black;
                this.BarGraph_2.BackColor = System.Drawing.Color.Black;
                this.BarGraph_1.BackColor = System.Drawing.Color.Black;
                this.BarGraph_0.BackColor = System.Drawing.Color.Black;
            }
            // Both check boxes are read with a non-short-circuit OR. When neither peak display is
            // on, Peak Hold is also unchecked, not just disabled, so it cannot stay set while
            // greyed out.
            if (this.CB_BarGraph_BGS_Peak_Bar.Checked | this.CB_BarGraph_BGS_Peak_Digit.Checked)
            {
                this.CB_BarGraph_BGS_Peak_Hold.Enabled = true;
                this.LB_Resp_Peak.Enabled = true;
                this.GB_Resp_Peak.Enabled = true;
                this.Track_Resp_Peak.Enabled = true;
            }
            else
            {
                this.CB_BarGraph_BGS_Peak_Hold.Enabled = false;
                this.CB_BarGraph_BGS_Peak_Hold.Checked = false;
                this.LB_Resp_Peak.Enabled = false;
                this.GB_Resp_Peak.Enabled = false;
                this.Track_Resp_Peak.Enabled = false;
            }
        }

        private void TC_Alm_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Order matters here. The form's fields are first saved into the working image under
            // the old AlarmNumber, and only then is the index changed and the new alarm loaded.
            // Reversing the order would write the previous alarm's values over the newly selected
            // one.
            Functions.TransferFormToDevMemImgWorkingAlarm(AlarmNumber);
            AlarmNumber = this.TC_Alm.SelectedIndex;
            Functions.TransferDevMemImgWorkingToFormAlarm(AlarmNumber);
        }

        private void RB_Scale_CheckedChanged(object sender, EventArgs e)
        {
            // There are three modes: none, SO and linear, with linear reached through the final
            // else. Only linear mode shows the graph panel, which also turns on live checking in
            // Lin_InOut_TextChanged.
            if (this.RB_Scale_None.Checked)
            {
                this.LB_Scale_SO.Enabled = false;
                this.Panel_Scale_SO.Enabled = false;
                this.LB_Scale_Lin.Enabled = false;
                this.Panel_Scale_Lin.Enabled = false;
                this.Panel_Scale_Lin_Graph.Visible = false;
                this.Label29.Visible = false;
                this.Label30.Visible = false;
            }
            else if (this.RB_Scale_SO.Checked)
            {
                this.LB_Scale_SO.Enabled = true;
                this.Panel_Scale_SO.Enabled = true;
                this.LB_Scale_Lin.Enabled = false;
                this.Panel_Scale_Lin.Enabled = false;
                this.Panel_Scale_Lin_Graph.Visible = false;
                this.Label29.Visible = false;
                this.Label30.Visible = false;
            }
            else
            {
                this.LB_Scale_SO.Enabled = false;
                this.Panel_Scale_SO.Enabled = false;
                this.LB_Scale_Lin.Enabled = true;
                this.Panel_Scale_Lin.Enabled = true;
                this.Panel_Scale_Lin_Graph.Visible = true;
                this.Label29.Visible = true;
                this.Label30.Visible = true;
            }
        }

        private void Track_Scale_NoDataPnts_Scroll(object sender, EventArgs e)
        {
            this.ShowLinearPointsInUse();
        }

        /// <summary>Update Linear Values shown for the selected number of data points</summary>
        public void ShowLinearPointsInUse()
        {
            // i is the number of points in use. Row j (from 2 to 19) is hidden when i <= j, so
            // rows 0 to i-1 show. For example, a value of 5 shows rows 2, 3 and 4 and hides 5 to
            // 19. Rows 0 and 1 are never hidden here.
            short i = (short)this.Track_Scale_NoDataPnts.Value;
            short j = 2;
            do
            {
                if (i <= j)
                {
                    ((Control)FormActions.Get_Lin_Lab_Ref((byte)j)).Visible = false;
                    ((Control)FormActions.Get_Lin_In_Ref((byte)j)).Visible = false;
                    ((Control)FormActions.Get_Lin_Out_Ref((byte)j)).Visible = false;
                }
                else
                {
                    ((Control)FormActions.Get_Lin_Lab_Ref((byte)j)).Visible = true;
                    ((Control)FormActions.Get_Lin_In_Ref((byte)j)).Visible = true;
                    ((Control)FormActions.Get_Lin_Out_Ref((byte)j)).Visible = true;
                }
                j++;
            }
            while (j <= 19);
            // Re-checks the rows in use, because changing the count can add or remove a row out of
            // order.
            ValidateAndShowLinear();
        }

        /// <summary>Validate and update screen Linear Values</summary>
        public void ValidateAndShowLinear()
        {
            // j is the number of points in use. Only inputs 1 to j-1 are compared with the row
            // before them.
            short j = (short)this.Track_Scale_NoDataPnts.Value;
            Track_Scale_NoDataPnts.Enabled = true;
            short i;
            bool Isvalid = true;
            double dbl_in_max;
            double dbl_in_min;
            double dbl_out_max;
            double dbl_out_min;
            short loopj = (short)(j - 1);
            i = 1;
            while (i <= loopj)
            {
                // Inputs must rise strictly. With inputs 0, 10, 10 and three points, row 2 turns
                // pink because 10 >= 10. Rows at or past the count keep whatever colour they last
                // had.
                if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)(i - 1))).Text) >= Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text))
                {
                    ((Control)FormActions.Get_Lin_In_Ref((byte)i)).BackColor = System.Drawing.Color.LightPink;
                    Isvalid = false;
                }
                else
                {
                    ((Control)FormActions.Get_Lin_In_Ref((byte)i)).BackColor = ((Control)FormActions.Get_Lin_In_Ref(0)).BackColor;
                }
                i++;
            }
            // Labels 74 and 42 show whenever any compared input failed to rise.
            if (Isvalid)
            {
                Label74.Visible = false;
                Label42.Visible = false;
            }
            else
            {
                Label74.Visible = true;
                Label42.Visible = true;
            }
            if (Isvalid)
            {
                dbl_in_max = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref(0)).Text);
                dbl_in_min = dbl_in_max;
                dbl_out_max = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref(0)).Text);
                dbl_out_min = dbl_out_max;
                loopj = (short)(j - 1);
                i = 1;
                while (i <= loopj)
                {
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text) > dbl_in_max)
                    {
                        dbl_in_max = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text) < dbl_in_min)
                    {
                        dbl_in_min = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)i)).Text) > dbl_out_max)
                    {
                        dbl_out_max = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)i)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)i)).Text) < dbl_out_min)
                    {
                        dbl_out_min = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)i)).Text);
                    }
                    i++;
                }
            }
            // Invalidate makes the graph panel repaint with the current table.
            Panel_Scale_Lin_Graph.Invalidate();
        }

        private void CtrlB_Scale_Lin_Reset_Click(object sender, EventArgs e)
        {
            short i = 0;
            do
            {
                ((Control)FormActions.Get_Lin_In_Ref((byte)i)).Text = "0";
                ((Control)FormActions.Get_Lin_Out_Ref((byte)i)).Text = "0";
                i++;
            }
            while (i <= 19);
            ((Control)FormActions.Get_Lin_In_Ref(1)).Text = "10";
            ((Control)FormActions.Get_Lin_Out_Ref(1)).Text = "100";
            // Setting Value from code does not raise Scroll, which fires only on user moves. The
            // explicit call to ShowLinearPointsInUse is therefore what hides rows 2 to 19 and
            // re-validates.
            Track_Scale_NoDataPnts.Value = 2;
            ShowLinearPointsInUse();
        }

        private void Lin_InOut_TextChanged(object sender, EventArgs e)
        {
            // Validation runs only while the graph panel is visible, which RB_Scale_CheckedChanged
            // allows only in linear mode. Edits made in other modes are checked later, when the
            // point count changes.
            if (Panel_Scale_Lin_Graph.Visible)
            {
                ValidateAndShowLinear();
            }
        }
    }
}
