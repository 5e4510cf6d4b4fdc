/*
 * Draws the linear scaling table, switches the output, alarm, measuring-mode and response controls
 * on and off, and applies quick setups. The graph paint reads rows 0 to the point count minus one
 * through FormActions and draws only while Label74 is hidden, which ValidateAndShowLinear arranges
 * when the inputs rise strictly. A mode change writes its code to DevMemImgWorking[592] before
 * offering to reload that mode's defaults through APM_M2 and push the image back to the form. Each
 * quick setup runs APM_Micro_CtrlB_QS_Def first, then sets the mode, the message and two input
 * points.
 */
using System;
using Microsoft.VisualBasic;
using System.Windows.Forms;

namespace _022121_00_R10_00
{
    // Form1's handlers for the linear scaling graph, the outputs, alarm enable, the Modbus tab,
    // the message text, response, mode and quick setups; FormActions looks up the linear rows.
    public partial class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Each point is scaled into the panel by its share of the range: x = (in - min in) / (max
        /// in - min in) * (Width - 1), and y the same with the outputs and Height - 1. With inputs
        /// 0 and 10, outputs 0 and 100 and a 101 by 51 panel, the points come out as (0, 0) and
        /// (100, 50), and the line is drawn from (-1, 49) to (99, -1).
        /// </summary>
        private void Panel_Scale_Lin_Graph_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            // Label74 is shown by ValidateAndShowLinear while any input row fails to rise above
            // the one before it; in that case nothing is drawn and the panel keeps only its
            // background.
            if (Label74.Visible == false)
            {
                // LinPnt walks the rows; LinPointsMax is the point count taken from the track bar.
                short LinPnt;
                // The I_ values are pixel positions of a segment's start (X1, Y1) and end (X, Y)
                // inside the panel.
                short LinPointsMax, I_X1, I_X, I_Y1, I_Y;
                // F_X and F_X1 end up as the largest and smallest input, F_Y and F_Y1 as the
                // largest and smallest output.
                double F_X, F_X1, F_Y, F_Y1;

                // Seeds every extreme from row 0, so the scan below only needs rows 1 onward;
                // hidden rows beyond the point count never take part.
                F_X = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref(0)).Text);
                F_X1 = F_X;
                F_Y = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref(0)).Text);
                F_Y1 = F_Y;

                // The checked cast throws OverflowException rather than wrapping if the track bar
                // value does not fit a short.
                LinPointsMax = checked((short)Track_Scale_NoDataPnts.Value);

                // Same min and max scan as in ValidateAndShowLinear, repeated here so the paint
                // has its own range; with two points only row 1 is compared.
                for (LinPnt = 1; LinPnt <= checked(LinPointsMax - 1); LinPnt++)
                {
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)LinPnt)).Text) > F_X)
                    {
                        F_X = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)LinPnt)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)LinPnt)).Text) < F_X1)
                    {
                        F_X1 = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)LinPnt)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)LinPnt)).Text) > F_Y)
                    {
                        F_Y = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)LinPnt)).Text);
                    }
                    if (Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)LinPnt)).Text) < F_Y1)
                    {
                        F_Y1 = Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)LinPnt)).Text);
                    }
                }

                // A zero-width range would divide by zero in the scaling below, so a flat table
                // such as outputs 0 and 0 instead gets one horizontal line across the middle of
                // the panel.
                if (F_Y == F_Y1 || F_X == F_X1)
                {
                    // With a 51-pixel-high panel the line sits at y = 25, since the integer
                    // division drops the half.
                    e.Graphics.DrawLine(System.Drawing.Pens.Black, 0, Panel_Scale_Lin_Graph.Height / 2, Panel_Scale_Lin_Graph.Width, Panel_Scale_Lin_Graph.Height / 2);
                    return;
                }

                // One segment per adjacent pair of rows, so n points draw n - 1 lines; two points
                // draw a single line from row 0 to row 1.
                for (LinPnt = 0; LinPnt <= checked(LinPointsMax - 2); LinPnt++)
                {
                    // The smallest input maps to 0 and the largest to Width - 1, so every point
                    // lands inside the panel's width before the one-pixel shift applied when
                    // drawing.
                    I_X1 = checked((short)Math.Round((Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)LinPnt)).Text) - F_X1) / (F_X - F_X1) * (Panel_Scale_Lin_Graph.Width - 1)));
                    I_Y1 = checked((short)Math.Round((Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)LinPnt)).Text) - F_Y1) / (F_Y - F_Y1) * (Panel_Scale_Lin_Graph.Height - 1)));
                    // The end of this segment is the start of the next one, so the segments join
                    // into one polyline.
                    I_X = checked((short)Math.Round((Functions.CDbl_Chk(((Control)FormActions.Get_Lin_In_Ref((byte)(LinPnt + 1))).Text) - F_X1) / (F_X - F_X1) * (Panel_Scale_Lin_Graph.Width - 1)));
                    I_Y = checked((short)Math.Round((Functions.CDbl_Chk(((Control)FormActions.Get_Lin_Out_Ref((byte)(LinPnt + 1))).Text) - F_Y1) / (F_Y - F_Y1) * (Panel_Scale_Lin_Graph.Height - 1)));
                    // Screen y grows downwards, so Height - 2 - I_Y puts the smallest output near
                    // the bottom and the largest at the top; both x values are moved one pixel
                    // left.
                    checked { e.Graphics.DrawLine(System.Drawing.Pens.Black, I_X1 - 1, Panel_Scale_Lin_Graph.Height - 2 - I_Y1, I_X - 1, Panel_Scale_Lin_Graph.Height - 2 - I_Y); }
                }
            }
        }

        /// <summary>
        /// Output 1 set as analogue enables its range settings and turns off its digital settings,
        /// and the alarm's OP1 switch checkbox is disabled and relabelled so an alarm cannot be
        /// pointed at it; the digital choice reverses each of these.
        /// </summary>
        private void RB_Outputs_Type_1_CheckedChanged(object sender, System.EventArgs e)
        {
            if (RB_Outputs_Type_1_Ana.Checked == true)
            {
                LB_Outputs_Range_1.Enabled = true;
                GB_Outputs_Range_1.Enabled = true;
                LB_Outputs_Digital_1.Enabled = false;
                GB_Outputs_Digital_1.Enabled = false;
                // Only Enabled and Text change here; the checkbox's Checked state is left as it
                // was.
                CB_Alm_A_OP_1_Enab.Enabled = false;
                CB_Alm_A_OP_1_Enab.Text = "OP1 unavailable, set as analogue";
            }
            else
            {
                LB_Outputs_Range_1.Enabled = false;
                GB_Outputs_Range_1.Enabled = false;
                LB_Outputs_Digital_1.Enabled = true;
                GB_Outputs_Digital_1.Enabled = true;
                CB_Alm_A_OP_1_Enab.Enabled = true;
                CB_Alm_A_OP_1_Enab.Text = "Switch output OP1";
            }
        }

        /// <summary>
        /// Mirrors the output 1 handler for output 2 and the alarm's OP2 switch checkbox.
        /// </summary>
        private void RB_Outputs_Type_2_CheckedChanged(object sender, System.EventArgs e)
        {
            if (RB_Outputs_Type_2_Ana.Checked == true)
            {
                LB_Outputs_Range_2.Enabled = true;
                GB_Outputs_Range_2.Enabled = true;
                LB_Outputs_Digital_2.Enabled = false;
                GB_Outputs_Digital_2.Enabled = false;
                CB_Alm_A_OP_2_Enab.Enabled = false;
                CB_Alm_A_OP_2_Enab.Text = "OP2 unavailable, set as analogue";
            }
            else
            {
                LB_Outputs_Range_2.Enabled = false;
                GB_Outputs_Range_2.Enabled = false;
                LB_Outputs_Digital_2.Enabled = true;
                GB_Outputs_Digital_2.Enabled = true;
                CB_Alm_A_OP_2_Enab.Enabled = true;
                CB_Alm_A_OP_2_Enab.Text = "Switch output OP2";
            }
        }

        /// <summary>
        /// Enabling an alarm makes its timing and action groups usable and shows the status picture
        /// for the alarm currently selected; disabling turns the groups off and hides that picture.
        /// </summary>
        private void RB_Alm_1_S_CheckedChanged(object sender, System.EventArgs e)
        {
            if (RB_Alm_S_Enable.Checked == true)
            {
                LB_Alm_T.Enabled = true;
                GB_Alm_T.Enabled = true;
                LB_Alm_A.Enabled = true;
                GB_Alm_A.Enabled = true;
                // AlarmNumber follows the alarm tab index, so alarm 0 owns PicB_Alm_1_Stat up to
                // alarm 9 with PicB_Alm_10_Stat; any other number changes only the groups.
                switch (AlarmNumber)
                {
                    case 0:
                        {
                            PicB_Alm_1_Stat.Visible = true;
                            break;
                        }
                    case 1:
                        {
                            PicB_Alm_2_Stat.Visible = true;
                            break;
                        }
                    case 2:
                        {
                            PicB_Alm_3_Stat.Visible = true;
                            break;
                        }
                    case 3:
                        {
                            PicB_Alm_4_Stat.Visible = true;
                            break;
                        }
                    case 4:
                        {
                            PicB_Alm_5_Stat.Visible = true;
                            break;
                        }
                    case 5:
                        {
                            PicB_Alm_6_Stat.Visible = true;
                            break;
                        }
                    case 6:
                        {
                            PicB_Alm_7_Stat.Visible = true;
                            break;
                        }
                    case 7:
                        {
                            PicB_Alm_8_Stat.Visible = true;
                            break;
                        }
                    case 8:
                        {
                            PicB_Alm_9_Stat.Visible = true;
                            break;
                        }
                    case 9:
                        {
                            PicB_Alm_10_Stat.Visible = true;
                            break;
                        }
                }
            }
            else
            {
                LB_Alm_T.Enabled = false;
                GB_Alm_T.Enabled = false;
                LB_Alm_A.Enabled = false;
                GB_Alm_A.Enabled = false;
                // Same mapping as above, here hiding the selected alarm's picture.
                switch (AlarmNumber)
                {
                    case 0:
                        {
                            PicB_Alm_1_Stat.Visible = false;
                            break;
                        }
                    case 1:
                        {
                            PicB_Alm_2_Stat.Visible = false;
                            break;
                        }
                    case 2:
                        {
                            PicB_Alm_3_Stat.Visible = false;
                            break;
                        }
                    case 3:
                        {
                            PicB_Alm_4_Stat.Visible = false;
                            break;
                        }
                    case 4:
                        {
                            PicB_Alm_5_Stat.Visible = false;
                            break;
                        }
                    case 5:
                        {
                            PicB_Alm_6_Stat.Visible = false;
                            break;
                        }
                    case 6:
                        {
                            PicB_Alm_7_Stat.Visible = false;
                            break;
                        }
                    case 7:
                        {
                            PicB_Alm_8_Stat.Visible = false;
                            break;
                        }
                    case 8:
                        {
                            PicB_Alm_9_Stat.Visible = false;
                            break;
                        }
                    case 9:
                        {
                            PicB_Alm_10_Stat.Visible = false;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Timer_BarGraph runs only while the Modbus register tab is active; TimerMode is set to 0
        /// before the timer starts, so its first tick already sees mode 0.
        /// </summary>
        private void TabPageModbusReg_Enter(object sender, System.EventArgs e)
        {
            TimerMode = 0;
            Timer_BarGraph.Enabled = true;
        }

        /// <summary>
        /// Stopping the timer on leave keeps it from ticking while other tabs are in use.
        /// </summary>
        private void TabPageModbusReg_Leave(object sender, System.EventArgs e)
        {
            Timer_BarGraph.Enabled = false;
        }

        /// <summary>
        /// Runs on every change of the message box, including changes written into it by EditMess
        /// while that editor is open.
        /// </summary>
        private void TB_Disp_Message_TextChanged(object sender, System.EventArgs e)
        {
            UpdateWorkingUnits();
        }

        /// <summary>
        /// One refresh covers all the response and intensity labels, whichever track bar moved.
        /// </summary>
        private void Track_Resp_ValueChanged(object sender, System.EventArgs e)
        {
            UpdateScrollBarValues();
        }

        /// <summary>
        /// The alarm, bar and digit bars step in 0.086 s with value v giving (v + 1) * 0.086, so v
        /// = 0 shows "0.08 Sec" and v = 12 shows "1.1 Sec". The peak bar doubles per step as (2^v -
        /// 1) * 2, so v = 0 shows "0.00 Sec" and v = 5, which is 62 s, shows "1.0 Min".
        /// </summary>
        public void UpdateScrollBarValues()
        {
            LB_Resp_Alarm_Value.Text = FormatTime((Track_Resp_Alarm.Value + 1) * 0.086d);
            LB_Resp_Bar_Value.Text = FormatTime((Track_Resp_Bar.Value + 1) * 0.086d);
            LB_Resp_Digit_Value.Text = FormatTime((Track_Resp_Digit.Value + 1) * 0.086d);
            LB_Resp_Peak_Value.Text = FormatTime((Math.Pow(2d, Track_Resp_Peak.Value) - 1d) * 2d);
            // Intensities are shown as whole percentages of the track bar value.
            LB_Gen_Intensity.Text = Strings.Format(Track_Gen_Intensity.Value, "##0") + "%";
            LB_Gen_Alarm_Intensity.Text = Strings.Format(Track_Gen_Alarm_Intensity.Value, "##0") + "%";
        }

        /// <summary>
        /// Each band keeps fewer digits as the time grows, and Int truncates rather than rounds, so
        /// 0.086 shows as 0.08 and 5.55 as 5.5.
        /// </summary>
        private string FormatTime(double Tm)
        {
            if (Tm < 1d)
            {
                // Below one second the value is cut to hundredths, so 0.999 shows as "0.99 Sec".
                return Strings.Format(Conversion.Int(Tm * 100d) / 100d, "0.00") + " Sec";
            }
            else if (Tm < 10d)
            {
                return Strings.Format(Conversion.Int(Tm * 10d) / 10d, "#0.0") + " Sec";
            }
            else if (Tm < 60d)
            {
                // Between 10 and 60 seconds only whole seconds are kept, so 59.9 shows as "59
                // Sec".
                return Strings.Format(Conversion.Int(Tm), "#0") + " Sec";
            }
            else
            {
                // Dividing by 6 counts tenths of a minute, which are 6 s each, so 90 s gives
                // Int(15) / 10 = "1.5 Min" and 119 s gives "1.9 Min".
                return Strings.Format(Conversion.Int(Tm / 6d) / 10d, "#0.0") + " Min";
            }
        }

        /// <summary>
        /// Shared by the three mode buttons: AM enables the external CT settings, VM the external
        /// PT settings, and any other state, which covers FM, the threshold settings. The mode code
        /// is then checked against byte 592.
        /// </summary>
        private void APM_M2_RB_Mode_CheckedChanged(object sender, System.EventArgs e)
        {
            if (APM_M2_RB_Mode_AM.Checked == true)
            {
                APM_M2_GB_ExtCT.Enabled = true;
                APM_M2_LB_ExtCT.Enabled = true;
                APM_M2_GB_ExtPT.Enabled = false;
                APM_M2_LB_ExtPT.Enabled = false;
                APM_M2_GB_Threshold.Enabled = false;
                APM_M2_LB_Threshold.Enabled = false;
            }
            else if (APM_M2_RB_Mode_VM.Checked == true)
            {
                APM_M2_GB_ExtCT.Enabled = false;
                APM_M2_LB_ExtCT.Enabled = false;
                APM_M2_GB_ExtPT.Enabled = true;
                APM_M2_LB_ExtPT.Enabled = true;
                APM_M2_GB_Threshold.Enabled = false;
                APM_M2_LB_Threshold.Enabled = false;
            }
            else
            {
                APM_M2_GB_ExtCT.Enabled = false;
                APM_M2_LB_ExtCT.Enabled = false;
                APM_M2_GB_ExtPT.Enabled = false;
                APM_M2_LB_ExtPT.Enabled = false;
                APM_M2_GB_Threshold.Enabled = true;
                APM_M2_LB_Threshold.Enabled = true;
            }

            // The prompt appears only when the chosen mode differs from the code already in byte
            // 592, so choosing the mode that is already stored asks nothing. The code is written
            // before asking, so answering No records the new mode and leaves every other setting
            // as it was.
            if ((APM_M2_RB_Mode_VM.Checked == true) & (DevMemImgWorking[592] != 0))
            {
                DevMemImgWorking[592] = 0; // Mode
                // Yes loads the general defaults, has APM_M2 write this mode and its units text
                // over them, and then refreshes the whole form from the working image.
                if (Microsoft.VisualBasic.Interaction.MsgBox("Mode has changed\nRestore Defaults for this mode", Microsoft.VisualBasic.MsgBoxStyle.YesNo, "Restore Mode Defaults") == Microsoft.VisualBasic.MsgBoxResult.Yes)
                {
                    APM_M2.APM_M2_GoLoadDefaults();
                    Functions.TransferDevMemImgWorkingToForm();
                }
            }
            else if ((APM_M2_RB_Mode_AM.Checked == true) & (DevMemImgWorking[592] != 1))
            {
                DevMemImgWorking[592] = 1;
                if (Microsoft.VisualBasic.Interaction.MsgBox("Mode has changed\nRestore Defaults for this mode", Microsoft.VisualBasic.MsgBoxStyle.YesNo, "Restore Mode Defaults") == Microsoft.VisualBasic.MsgBoxResult.Yes)
                {
                    APM_M2.APM_M2_GoLoadAmDefaults();
                    Functions.TransferDevMemImgWorkingToForm();
                }
            }
            else if ((APM_M2_RB_Mode_FM.Checked == true) & (DevMemImgWorking[592] != 2))
            {
                DevMemImgWorking[592] = 2;
                if (Microsoft.VisualBasic.Interaction.MsgBox("Mode has changed\nRestore Defaults for this mode", Microsoft.VisualBasic.MsgBoxStyle.YesNo, "Restore Mode Defaults") == Microsoft.VisualBasic.MsgBoxResult.Yes)
                {
                    APM_M2.APM_M2_GoLoadFmDefaults();
                    Functions.TransferDevMemImgWorkingToForm();
                }
            }
        }

        /// <summary>
        /// The CT panel is usable only while the CT option is selected; the PT and offset handlers
        /// below follow the same rule for their panels.
        /// </summary>
        private void APM_M2_RB_ExtCT_CheckedChanged(object sender, System.EventArgs e)
        {
            if (APM_M2_RB_ExtCT_CT.Checked == true)
            {
                APM_M2_Panel_ExtCT.Enabled = true;
            }
            else
            {
                APM_M2_Panel_ExtCT.Enabled = false;
            }
        }

        private void APM_M2_RB_ExtPT_CheckedChanged(object sender, System.EventArgs e)
        {
            if (APM_M2_RB_ExtPT_PT.Checked == true)
            {
                APM_M2_Panel_ExtPT.Enabled = true;
            }
            else
            {
                APM_M2_Panel_ExtPT.Enabled = false;
            }
        }

        private void APM_M2_RB_Threshold_CheckedChanged(object sender, System.EventArgs e)
        {
            if (APM_M2_RB_Threshold_Offset.Checked == true)
            {
                APM_M2_Panel_Threshold.Enabled = true;
            }
            else
            {
                APM_M2_Panel_Threshold.Enabled = false;
            }
        }

        /// <summary>
        /// Unipolar voltage: inputs 0 to 10 paired with outputs 0 to 100 from the shared setup, so
        /// an input of 5 maps to 50.
        /// </summary>
        private void APM_Micro_CtrlB_QS_Uni_V_Click(object sender, System.EventArgs e)
        {
            // Runs first so the bar graph, linear scaling and output points are in place before
            // the mode-specific values below.
            APM_Micro_CtrlB_QS_Def();
            // Setting the mode can raise the restore-defaults prompt; the message and inputs come
            // after it, so they are written after any reload the prompt triggers.
            APM_M2_RB_Mode_VM.Checked = true;
            // The same 4-character units text that APM_M2 writes for VM defaults.
            TB_Disp_Message.Text = "V  %";
            Lin_In_0.Text = "0";
            Lin_In_1.Text = "10";
        }

        /// <summary>
        /// Bipolar voltage: inputs -10 to 10 across outputs 0 to 100, so an input of 0 maps to 50.
        /// </summary>
        private void APM_Micro_CtrlB_QS_Bi_V_Click(object sender, System.EventArgs e)
        {
            APM_Micro_CtrlB_QS_Def();
            APM_M2_RB_Mode_VM.Checked = true;
            TB_Disp_Message.Text = "V  %";
            Lin_In_0.Text = "-10";
            Lin_In_1.Text = "10";
        }

        /// <summary>
        /// The current quick setups all use AM mode with the "I  %" units text; only their two
        /// input points differ.
        /// </summary>
        private void APM_Micro_CtrlB_QS_Uni_mA_Click(object sender, System.EventArgs e)
        {
            APM_Micro_CtrlB_QS_Def();
            APM_M2_RB_Mode_AM.Checked = true;
            TB_Disp_Message.Text = "I  %";
            Lin_In_0.Text = "4";
            Lin_In_1.Text = "20";
        }

        private void APM_Micro_CtrlB_QS_Bi_mA_Click(object sender, System.EventArgs e)
        {
            APM_Micro_CtrlB_QS_Def();
            APM_M2_RB_Mode_AM.Checked = true;
            TB_Disp_Message.Text = "I  %";
            Lin_In_0.Text = "10";
            Lin_In_1.Text = "50";
        }

        private void APM_Micro_CtrlB_QS_Uni_uA_Click(object sender, System.EventArgs e)
        {
            APM_Micro_CtrlB_QS_Def();
            APM_M2_RB_Mode_AM.Checked = true;
            TB_Disp_Message.Text = "I  %";
            Lin_In_0.Text = "0";
            Lin_In_1.Text = "200";
        }

        private void APM_Micro_CtrlB_QS_Bi_uA_Click(object sender, System.EventArgs e)
        {
            APM_Micro_CtrlB_QS_Def();
            APM_M2_RB_Mode_AM.Checked = true;
            TB_Disp_Message.Text = "I  %";
            Lin_In_0.Text = "-200";
            Lin_In_1.Text = "200";
        }

        /// <summary>
        /// Common base for every quick setup: a 0 to 100 bar graph that is neither percent nor
        /// centred, and linear scaling with two points whose outputs are 0 and 100.
        /// </summary>
        private void APM_Micro_CtrlB_QS_Def()
        {
            // Bar Graph
            TB_BarGraph_BGS_Disp_Min.Text = "0";
            TB_BarGraph_BGS_Disp_Max.Text = "100";
            // Unchecking both selects the plain bottom-up bar with labels taken from the minimum
            // and maximum set just above.
            CB_BarGraph_BGS_Percent.Checked = false;
            CB_BarGraph_BGS_Centre.Checked = false;
            // Scaling
            RB_Scale_Lin.Checked = true;
            // Two points cover rows 0 and 1, the only rows the quick setups fill.
            Track_Scale_NoDataPnts.Value = 2;
            Lin_Out_0.Text = "0";
            Lin_Out_1.Text = "100";
        }
    }

    /// <summary>
    /// Turns a row number into that row's label, input or output control on the default Form1
    /// instance, so loops can address the 20 rows by index. Callers cast the result to Control, so
    /// an index above 19 gives null and a NullReferenceException when it is used.
    /// </summary>
    internal static class FormActions
    {
        /// <summary>
        /// Returns the label of row Index; rows 0 to 19 each map to the control with the same
        /// number.
        /// </summary>
        public static object Get_Lin_Lab_Ref(byte Index)
        {
            object Get_Lin_Lab_Ref;
            switch (Index)
            {
                case 0:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_0;
                        break;
                    }
                case 1:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_1;
                        break;
                    }
                case 2:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_2;
                        break;
                    }
                case 3:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_3;
                        break;
                    }
                case 4:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_4;
                        break;
                    }
                case 5:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_5;
                        break;
                    }
                case 6:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_6;
                        break;
                    }
                case 7:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_7;
                        break;
                    }
                case 8:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_8;
                        break;
                    }
                case 9:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_9;
                        break;
                    }
                case 10:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_10;
                        break;
                    }
                case 11:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_11;
                        break;
                    }
                case 12:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_12;
                        break;
                    }
                case 13:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_13;
                        break;
                    }
                case 14:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_14;
                        break;
                    }
                case 15:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_15;
                        break;
                    }
                case 16:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_16;
                        break;
                    }
                case 17:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_17;
                        break;
                    }
                case 18:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_18;
                        break;
                    }
                case 19:
                    {
                        Get_Lin_Lab_Ref = My.MyProject.Forms.Form1.Lin_Lab_19;
                        break;
                    }

                // Any index from 20 to 255 falls here and gets null.
                default:
                    {
                        Get_Lin_Lab_Ref = null;
                        break;
                    }
            }

            return Get_Lin_Lab_Ref;
        }

        /// <summary>
        /// Returns the input text box of row Index, the value compared for the strictly rising
        /// check and used as the graph's x.
        /// </summary>
        public static object Get_Lin_In_Ref(byte Index)
        {
            object Get_Lin_In_Ref;
            switch (Index)
            {
                case 0:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_0;
                        break;
                    }
                case 1:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_1;
                        break;
                    }
                case 2:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_2;
                        break;
                    }
                case 3:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_3;
                        break;
                    }
                case 4:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_4;
                        break;
                    }
                case 5:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_5;
                        break;
                    }
                case 6:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_6;
                        break;
                    }
                case 7:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_7;
                        break;
                    }
                case 8:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_8;
                        break;
                    }
                case 9:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_9;
                        break;
                    }
                case 10:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_10;
                        break;
                    }
                case 11:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_11;
                        break;
                    }
                case 12:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_12;
                        break;
                    }
                case 13:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_13;
                        break;
                    }
                case 14:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_14;
                        break;
                    }
                case 15:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_15;
                        break;
                    }
                case 16:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_16;
                        break;
                    }
                case 17:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_17;
                        break;
                    }
                case 18:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_18;
                        break;
                    }
                case 19:
                    {
                        Get_Lin_In_Ref = My.MyProject.Forms.Form1.Lin_In_19;
                        break;
                    }

                default:
                    {
                        Get_Lin_In_Ref = null;
                        break;
                    }
            }

            return Get_Lin_In_Ref;
        }

        /// <summary>
        /// Returns the output text box of row Index, the value used as the graph's y.
        /// </summary>
        public static object Get_Lin_Out_Ref(byte Index)
        {
            object Get_Lin_Out_Ref;
            switch (Index)
            {
                case 0:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_0;
                        break;
                    }
                case 1:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_1;
                        break;
                    }
                case 2:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_2;
                        break;
                    }
                case 3:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_3;
                        break;
                    }
                case 4:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_4;
                        break;
                    }
                case 5:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_5;
                        break;
                    }
                case 6:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_6;
                        break;
                    }
                case 7:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_7;
                        break;
                    }
                case 8:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_8;
                        break;
                    }
                case 9:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_9;
                        break;
                    }
                case 10:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_10;
                        break;
                    }
                case 11:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_11;
                        break;
                    }
                case 12:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_12;
                        break;
                    }
                case 13:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_13;
                        break;
                    }
                case 14:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_14;
                        break;
                    }
                case 15:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_15;
                        break;
                    }
                case 16:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_16;
                        break;
                    }
                case 17:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_17;
                        break;
                    }
                case 18:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_18;
                        break;
                    }
                case 19:
                    {
                        Get_Lin_Out_Ref = My.MyProject.Forms.Form1.Lin_Out_19;
                        break;
                    }

                default:
                    {
                        Get_Lin_Out_Ref = null;
                        break;
                    }
            }

            return Get_Lin_Out_Ref;
        }
    }
}
