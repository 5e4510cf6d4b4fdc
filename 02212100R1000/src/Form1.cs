/*
 * Builds the configuration window in code and ties its life cycle to Functions, which does the
 * device and image work. The constructor points Functions and FormLink at this window, builds the
 * controls, then reads the data storage path from saved settings. On load it looks for the device,
 * lists its details if one is found, and fills the working image with defaults before copying it
 * into the controls. File Load reads a file into the working image and then into the controls,
 * while File Save copies the controls into the image first and then writes it. Device-change
 * messages and closing are passed on to Functions.
 */
using Microsoft.VisualBasic;
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace _022121_00_R10_00
{
    /// <summary>
    /// The main window: its state, its controls, and the start, device-change and close events
    /// that join it to Functions. The old-layout controls that Functions packs into the
    /// configuration image sit on the "Settings" tab; alarm 1 and 2's own controls on TC_Alm's
    /// two tabs.
    /// </summary>
    public partial class Form1
    {
        /// <summary>
        /// OnLoad reads this to decide whether the manufacturer, product and firmware lines are
        /// listed.
        /// </summary>
        public bool ApmDeviceDetected;
        public string ApmDevicePathName = "", ApmDeviceManufacturer = "", ApmDeviceProductName = "", ApmDeviceProductFirmware = "";
        public string BrandProdCodeName = "APM";
        public bool CalPasswordEntered;
        public string DataStoragePath;
        public byte[] DevCalImage = new byte[256];
        // Index 592 holds the APM_M2 mode.
        public byte[] DevMemImgWorking = new byte[593];
        public byte[] DevMemImgStored = new byte[593];
        public int AlarmNumber;
        public int TimerMode;

        public MenuStrip MenuStrip1;
        public ToolStripMenuItem LoadToolStripMenuItem, SaveToolStripMenuItem1;
        public StatusStrip StatusStrip1;
        public ToolStripStatusLabel ToolStripStatusLabel2;
        public ListBox lstResults;
        public SaveFileDialog SaveFileDialog1 = new SaveFileDialog();
        public OpenFileDialog OpenFileDialog1 = new OpenFileDialog();
        public Timer Timer_BarGraph = new Timer();
        public TabControl TabControl1, TC_Alm;
        public TabPage TabPageModbusReg;

        public CheckBox CheckBox1, CheckBox2, CheckBox3, CheckBox4, CheckBox5, CheckBox6, CheckBox7, CheckBox8, CheckBox9, CheckBox10, CheckBox11;
        public RadioButton RadioButton5, RadioButton6, RadioButton7, RadioButton8, RadioButton9, RadioButton10, RadioButton11, RadioButton12,
            RadioButton19, RadioButton20, RadioButton21, RadioButton22, RadioButton23, RadioButton24, RadioButton25, RadioButton26, RadioButton27,
            RadioButton31, RadioButton32, RadioButton33, RadioButton34, RadioButton35, RadioButton36, RadioButton37,
            RadioButton41, RadioButton42, RadioButton43, RadioButton44, RadioButton45, RadioButton46, RadioButton49, RadioButton50;
        public RadioButton RB_DP0, RB_DP1, RB_DP2, RB_DP3, RB_NRF_50, RB_NRF_60, RB_U_C, RB_U_F,
            RB_Thermo_Type_B, RB_Thermo_Type_E, RB_Thermo_Type_J, RB_Thermo_Type_K, RB_Thermo_Type_N, RB_Thermo_Type_R, RB_Thermo_Type_S, RB_Thermo_Type_T;
        public TextBox TextBox1, TextBox2, TextBox5, TextBox6, TextBox7, TextBox8, TextBox9, TextBox10, TextBox11, TextBox12,
            TextBox15, TextBox16, TextBox17, TextBox18, TextOp1, TextOp2;
        public TrackBar TrackBar1, TrackBar2, TrackBar3, TrackBar4, TrackBar5, TrackBar6, TrackBar7, TrackBar8, TrackBar9;
        public Label TrackBar1Label, TrackBar2Label, TrackBar3Label, TrackBar4Label, TrackBar5Label, TrackBar6Label, TrackBar7Label, TrackBar8Label, TrackBar9Label;

        public TextBox TB_Disp_Message, TB_BarGraph_BGS_Disp_Max, TB_BarGraph_BGS_Disp_Min;
        public Button TextDefBut;
        public CheckBox CB_BarGraph_BGS_Centre, CB_BarGraph_BGS_Percent, CB_BarGraph_BGS_Peak_Bar, CB_BarGraph_BGS_Peak_Digit, CB_BarGraph_BGS_Peak_Hold;
        public Label LB_BarGraph_BGS_Bar_Top, LB_BarGraph_BGS_Bar_3_4, LB_BarGraph_BGS_Bar_1_2, LB_BarGraph_BGS_Bar_1_4, LB_BarGraph_BGS_Bar_Bottom, LB_BarGraph_BGS_X10;
        public Panel BarGraph_0, BarGraph_1, BarGraph_2, BarGraph_3, BarGraph_4, BarGraph_5, BarGraph_6, BarGraph_7, BarGraph_8, BarGraph_9, BarGraph_10,
            BarGraph_11, BarGraph_12, BarGraph_13, BarGraph_14, BarGraph_15, BarGraph_16, BarGraph_17, BarGraph_18, BarGraph_19, BarGraph_20;

        public RadioButton APM_M2_RB_Mode_VM, APM_M2_RB_Mode_AM, APM_M2_RB_Mode_FM, APM_M2_RB_ExtCT_CT, APM_M2_RB_ExtPT_PT, APM_M2_RB_Threshold_Offset;
        public GroupBox APM_M2_GB_ExtCT, APM_M2_GB_ExtPT, APM_M2_GB_Threshold;
        public Label APM_M2_LB_ExtCT, APM_M2_LB_ExtPT, APM_M2_LB_Threshold;
        public Panel APM_M2_Panel_ExtCT, APM_M2_Panel_ExtPT, APM_M2_Panel_Threshold;
        public Button APM_Micro_CtrlB_QS_Uni_V, APM_Micro_CtrlB_QS_Bi_V, APM_Micro_CtrlB_QS_Uni_mA, APM_Micro_CtrlB_QS_Bi_mA, APM_Micro_CtrlB_QS_Uni_uA, APM_Micro_CtrlB_QS_Bi_uA;

        public GroupBox GB_Resp_Peak;
        public Label LB_Resp_Peak, LB_Resp_Alarm_Value, LB_Resp_Bar_Value, LB_Resp_Digit_Value, LB_Resp_Peak_Value, LB_Gen_Intensity, LB_Gen_Alarm_Intensity;
        public TrackBar Track_Resp_Alarm, Track_Resp_Bar, Track_Resp_Digit, Track_Resp_Peak, Track_Gen_Intensity, Track_Gen_Alarm_Intensity;

        public RadioButton RB_Alm_S_Enable, RB_Outputs_Type_1_Ana, RB_Outputs_Type_2_Ana;
        public GroupBox GB_Alm_T, GB_Alm_A, GB_Outputs_Range_1, GB_Outputs_Range_2, GB_Outputs_Digital_1, GB_Outputs_Digital_2;
        public Label LB_Alm_T, LB_Alm_A, LB_Outputs_Range_1, LB_Outputs_Range_2, LB_Outputs_Digital_1, LB_Outputs_Digital_2;
        public CheckBox CB_Alm_A_OP_1_Enab, CB_Alm_A_OP_2_Enab;
        public PictureBox PicB_Alm_1_Stat, PicB_Alm_2_Stat, PicB_Alm_3_Stat, PicB_Alm_4_Stat, PicB_Alm_5_Stat, PicB_Alm_6_Stat, PicB_Alm_7_Stat, PicB_Alm_8_Stat, PicB_Alm_9_Stat, PicB_Alm_10_Stat;

        public RadioButton RB_Scale_None, RB_Scale_SO, RB_Scale_Lin;
        public Label LB_Scale_SO, LB_Scale_Lin, Label29, Label30, Label42, Label74;
        public Panel Panel_Scale_SO, Panel_Scale_Lin, Panel_Scale_Lin_Graph;
        public TrackBar Track_Scale_NoDataPnts;
        public Button CtrlB_Scale_Lin_Reset;
        public Label Lin_Lab_0, Lin_Lab_1, Lin_Lab_2, Lin_Lab_3, Lin_Lab_4, Lin_Lab_5, Lin_Lab_6, Lin_Lab_7, Lin_Lab_8, Lin_Lab_9,
            Lin_Lab_10, Lin_Lab_11, Lin_Lab_12, Lin_Lab_13, Lin_Lab_14, Lin_Lab_15, Lin_Lab_16, Lin_Lab_17, Lin_Lab_18, Lin_Lab_19;
        public TextBox Lin_In_0, Lin_In_1, Lin_In_2, Lin_In_3, Lin_In_4, Lin_In_5, Lin_In_6, Lin_In_7, Lin_In_8, Lin_In_9,
            Lin_In_10, Lin_In_11, Lin_In_12, Lin_In_13, Lin_In_14, Lin_In_15, Lin_In_16, Lin_In_17, Lin_In_18, Lin_In_19;
        public TextBox Lin_Out_0, Lin_Out_1, Lin_Out_2, Lin_Out_3, Lin_Out_4, Lin_Out_5, Lin_Out_6, Lin_Out_7, Lin_Out_8, Lin_Out_9,
            Lin_Out_10, Lin_Out_11, Lin_Out_12, Lin_Out_13, Lin_Out_14, Lin_Out_15, Lin_Out_16, Lin_Out_17, Lin_Out_18, Lin_Out_19;

        public TextBox TB_Cal_M_SN1, TB_Cal_M_SN2, TB_Cal_M_SN3, TB_Cal_M_SN4;
        public Button CtrlB_Cal_WriteCal, CtrlB_Cal_Ram2Rom, CtrlB_Cal_StoreCal, CtrlB_Cal_LoadCal;
        /// <summary>
        /// Private, and created only by the reflection loop in InitializeComponent, which finds
        /// them by name, so the gaps in the numbering decide which numbers get a box or a caption.
        /// </summary>
        private TextBox _TB_Cal_12, _TB_Cal_13, _TB_Cal_14, _TB_Cal_15, _TB_Cal_16, _TB_Cal_17, _TB_Cal_18, _TB_Cal_19, _TB_Cal_20, _TB_Cal_21,
            _TB_Cal_22, _TB_Cal_23, _TB_Cal_24, _TB_Cal_25, _TB_Cal_26, _TB_Cal_27, _TB_Cal_28, _TB_Cal_29, _TB_Cal_30, _TB_Cal_31, _TB_Cal_32,
            _TB_Cal_33, _TB_Cal_34, _TB_Cal_35, _TB_Cal_36, _TB_Cal_37, _TB_Cal_38, _TB_Cal_39, _TB_Cal_40, _TB_Cal_41, _TB_Cal_42, _TB_Cal_43,
            _TB_Cal_44, _TB_Cal_45, _TB_Cal_46, _TB_Cal_47, _TB_Cal_50, _TB_Cal_52;
        private Label _LB_Cal_14, _LB_Cal_16, _LB_Cal_17, _LB_Cal_18, _LB_Cal_19, _LB_Cal_20, _LB_Cal_21, _LB_Cal_22, _LB_Cal_23, _LB_Cal_24,
            _LB_Cal_25, _LB_Cal_26, _LB_Cal_27, _LB_Cal_28, _LB_Cal_29, _LB_Cal_30, _LB_Cal_31, _LB_Cal_32, _LB_Cal_33, _LB_Cal_34, _LB_Cal_35,
            _LB_Cal_36, _LB_Cal_37, _LB_Cal_38, _LB_Cal_39, _LB_Cal_40, _LB_Cal_41, _LB_Cal_42, _LB_Cal_43, _LB_Cal_44, _LB_Cal_45, _LB_Cal_46,
            _LB_Cal_47, _LB_Cal_48, _LB_Cal_50;

        /// <summary>
        /// Functions.FrmMy and the three FormLink lookups are set before InitializeComponent, so
        /// they are in place before any control or handler exists.
        /// </summary>
        public Form1()
        {
            Functions.FrmMy = this;
            FormLink.Get_Lin_Lab_Ref = FormActions.Get_Lin_Lab_Ref;
            FormLink.Get_Lin_In_Ref = FormActions.Get_Lin_In_Ref;
            FormLink.Get_Lin_Out_Ref = FormActions.Get_Lin_Out_Ref;
            InitializeComponent();
            // Reads the Path value of the DataStorage section, under an application name equal to
            // the executable's file name taken from its CodeBase URI, and gets an empty string
            // when nothing has been saved.
            DataStoragePath = Interaction.GetSetting(Path.GetFileName(Assembly.GetExecutingAssembly().GetName().CodeBase), "DataStorage", "Path", "");
        }

        /// <summary>
        /// Defaults are loaded whether or not a device was found, and the controls are filled from
        /// the working image right after that.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            Functions.FindTheHid();
            Functions.RegisterMyApm();
            if (ApmDeviceDetected)
            {
                lstResults.Items.Add("  Manufacturer = " + ApmDeviceManufacturer);
                lstResults.Items.Add("  Product = " + ApmDeviceProductName);
                lstResults.Items.Add("  Firmware = " + ApmDeviceProductFirmware);
            }
            Functions.GoLoadDefaults();
            Functions.TransferDevMemImgWorkingToForm();
        }

        /// <summary>
        /// Only WM_DEVICECHANGE goes to Functions, and every message, that one included, still
        /// reaches the base window procedure.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == Functions.WM_DEVICECHANGE)
                Functions.OnDeviceChange(m);
            base.WndProc(ref m);
        }

        /// <summary>
        /// Functions is shut down before the base raises FormClosed to other handlers.
        /// </summary>
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            Functions.Shutdown();
            base.OnFormClosed(e);
        }

        /// <summary>
        /// Control.Invoke runs AccessForm on the window's own thread and blocks the caller until it
        /// returns, so other threads can change controls through this method.
        /// </summary>
        public void MyMarshalToForm(string action, string textToAdd)
        {
            Invoke(new Functions.MarshalToForm(Functions.AccessForm), action, textToAdd);
        }

        /// <summary>Brings bytes 16 to 19 of the working image, the units text, up to date from TB_Disp_Message.</summary>
        public void UpdateWorkingUnits()
        {
            // PadRight fills text shorter than four characters with spaces, and only the first
            // four characters are used, so "mA" is stored as 'm', 'A', space, space. Strings.Asc
            // gives each character's code in the current code page before the byte cast.
            string Units = TB_Disp_Message.Text.PadRight(4);
            for (int i = 0; i < 4; i++)
                DevMemImgWorking[16 + i] = (byte)Strings.Asc(Units[i]);
        }

        private void LoadToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // A cancelled dialog reads nothing and leaves the controls as they are. On OK the path
            // is split into folder and file name for GoLoadConfigurationData, and the controls are
            // then refreshed from the new image.
            if (OpenFileDialog1.ShowDialog() == DialogResult.OK)
            {
                Functions.GoLoadConfigurationData(Path.GetDirectoryName(OpenFileDialog1.FileName), Path.GetFileName(OpenFileDialog1.FileName));
                Functions.TransferDevMemImgWorkingToForm();
            }
        }

        private void SaveToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            // The controls are copied into the working image before the dialog opens, so the image
            // is brought up to date even when the save is cancelled.
            Functions.TransferFormToDevMemImgWorking();
            if (SaveFileDialog1.ShowDialog() == DialogResult.OK)
                Functions.GoSaveConfigurationData(Path.GetDirectoryName(SaveFileDialog1.FileName), Path.GetFileName(SaveFileDialog1.FileName));
        }

        /// <summary>
        /// Docked controls lay out from the last added to the first: the menu takes the top, the
        /// status strip and then the result list take the bottom, and TabControl1, added first,
        /// fills what remains. Bar segments are made from 20 down to 0 in a top-down panel, which
        /// puts segment 20 at the top. The calibration loop looks up _LB_Cal_n and _TB_Cal_n by
        /// reflection for n from 12 to 52 and skips any missing field, so n = 48 gets only a label.
        /// A renamed field is left null. Putting into RadioButton19.Parent reaches the same inner
        /// panel.
        /// </summary>
        private void InitializeComponent()
        {
            Text = "Panel meter configuration";
            ClientSize = new Size(1000, 720);
            MenuStrip1 = new MenuStrip();
            var File = new ToolStripMenuItem("File");
            LoadToolStripMenuItem = new ToolStripMenuItem("Load", null, LoadToolStripMenuItem_Click);
            SaveToolStripMenuItem1 = new ToolStripMenuItem("Save", null, SaveToolStripMenuItem1_Click);
            File.DropDownItems.AddRange(new ToolStripItem[] { LoadToolStripMenuItem, SaveToolStripMenuItem1 });
            MenuStrip1.Items.Add(File);
            StatusStrip1 = new StatusStrip();
            ToolStripStatusLabel2 = new ToolStripStatusLabel("Disconnected");
            StatusStrip1.Items.Add(ToolStripStatusLabel2);
            lstResults = new ListBox { Dock = DockStyle.Bottom, Height = 110 };
            TabControl1 = new TabControl { Dock = DockStyle.Fill };
            Controls.Add(TabControl1);
            Controls.Add(lstResults);
            Controls.Add(StatusStrip1);
            Controls.Add(MenuStrip1);
            MainMenuStrip = MenuStrip1;

            // Display: message, bar-graph preview.
            var Disp = Page(TabControl1, "Display");
            var Msg = Box(Disp, "Display message", 300, 80);
            TB_Disp_Message = Put(Msg, new TextBox { MaxLength = 4 }, null, 80);
            TB_Disp_Message.TextChanged += TB_Disp_Message_TextChanged;
            TextDefBut = Put(Msg, new Button(), "Edit", 80);
            TextDefBut.Click += TextDefBut_Click;
            var Bgs = Box(Disp, "Bar graph", 400, 560);
            TB_BarGraph_BGS_Disp_Max = Put(Bgs, new TextBox(), null, 80);
            TB_BarGraph_BGS_Disp_Min = Put(Bgs, new TextBox(), null, 80);
            CB_BarGraph_BGS_Centre = Put(Bgs, new CheckBox(), "Centre");
            CB_BarGraph_BGS_Percent = Put(Bgs, new CheckBox(), "Percent");
            CB_BarGraph_BGS_Peak_Bar = Put(Bgs, new CheckBox(), "Peak bar");
            CB_BarGraph_BGS_Peak_Digit = Put(Bgs, new CheckBox(), "Peak digit");
            CB_BarGraph_BGS_Peak_Hold = Put(Bgs, new CheckBox(), "Peak hold");
            foreach (var c in new CheckBox[] { CB_BarGraph_BGS_Centre, CB_BarGraph_BGS_Percent, CB_BarGraph_BGS_Peak_Bar, CB_BarGraph_BGS_Peak_Digit })
                c.CheckedChanged += CB_Disp_BGS_CheckedChanged;
            TB_BarGraph_BGS_Disp_Max.TextChanged += CB_Disp_BGS_CheckedChanged;
            TB_BarGraph_BGS_Disp_Min.TextChanged += CB_Disp_BGS_CheckedChanged;
            var Scale = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, Size = new Size(60, 330) };
            Put(Bgs, Scale);
            LB_BarGraph_BGS_X10 = Put(Scale, new Label(), "x10");
            LB_BarGraph_BGS_Bar_Top = Put(Scale, new Label { Height = 58 });
            LB_BarGraph_BGS_Bar_3_4 = Put(Scale, new Label { Height = 58 });
            LB_BarGraph_BGS_Bar_1_2 = Put(Scale, new Label { Height = 58 });
            LB_BarGraph_BGS_Bar_1_4 = Put(Scale, new Label { Height = 58 });
            LB_BarGraph_BGS_Bar_Bottom = Put(Scale, new Label());
            var Bar = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, Size = new Size(30, 330) };
            Put(Bgs, Bar);
            var Segments = new Panel[21];
            for (int i = 20; i >= 0; i--)
                Segments[i] = Put(Bar, new Panel { Size = new Size(20, 10), BorderStyle = BorderStyle.FixedSingle, BackColor = Color.White, Margin = new Padding(1) });
            BarGraph_0 = Segments[0]; BarGraph_1 = Segments[1]; BarGraph_2 = Segments[2]; BarGraph_3 = Segments[3]; BarGraph_4 = Segments[4];
            BarGraph_5 = Segments[5]; BarGraph_6 = Segments[6]; BarGraph_7 = Segments[7]; BarGraph_8 = Segments[8]; BarGraph_9 = Segments[9];
            BarGraph_10 = Segments[10]; BarGraph_11 = Segments[11]; BarGraph_12 = Segments[12]; BarGraph_13 = Segments[13]; BarGraph_14 = Segments[14];
            BarGraph_15 = Segments[15]; BarGraph_16 = Segments[16]; BarGraph_17 = Segments[17]; BarGraph_18 = Segments[18]; BarGraph_19 = Segments[19];
            BarGraph_20 = Segments[20];

            // Mode and quick setups.
            var Mode = Page(TabControl1, "Mode");
            var Modes = Box(Mode, "Mode", 300, 60);
            APM_M2_RB_Mode_VM = Put(Modes, new RadioButton(), "VM");
            APM_M2_RB_Mode_AM = Put(Modes, new RadioButton(), "AM");
            APM_M2_RB_Mode_FM = Put(Modes, new RadioButton(), "FM");
            foreach (var r in new[] { APM_M2_RB_Mode_VM, APM_M2_RB_Mode_AM, APM_M2_RB_Mode_FM })
                r.CheckedChanged += APM_M2_RB_Mode_CheckedChanged;
            APM_M2_LB_ExtCT = Put(Mode, new Label(), "External CT");
            APM_M2_GB_ExtCT = Box(Mode, "External CT", 300, 90);
            APM_M2_RB_ExtCT_CT = Put(APM_M2_GB_ExtCT, new RadioButton(), "CT");
            Put(APM_M2_GB_ExtCT, new RadioButton { Checked = true }, "None");
            APM_M2_RB_ExtCT_CT.CheckedChanged += APM_M2_RB_ExtCT_CheckedChanged;
            APM_M2_Panel_ExtCT = Put(APM_M2_GB_ExtCT, new Panel { Size = new Size(100, 20), Enabled = false });
            APM_M2_LB_ExtPT = Put(Mode, new Label(), "External PT");
            APM_M2_GB_ExtPT = Box(Mode, "External PT", 300, 90);
            APM_M2_RB_ExtPT_PT = Put(APM_M2_GB_ExtPT, new RadioButton(), "PT");
            Put(APM_M2_GB_ExtPT, new RadioButton { Checked = true }, "None");
            APM_M2_RB_ExtPT_PT.CheckedChanged += APM_M2_RB_ExtPT_CheckedChanged;
            APM_M2_Panel_ExtPT = Put(APM_M2_GB_ExtPT, new Panel { Size = new Size(100, 20), Enabled = false });
            APM_M2_LB_Threshold = Put(Mode, new Label(), "Threshold");
            APM_M2_GB_Threshold = Box(Mode, "Threshold", 300, 90);
            APM_M2_RB_Threshold_Offset = Put(APM_M2_GB_Threshold, new RadioButton(), "Offset");
            Put(APM_M2_GB_Threshold, new RadioButton { Checked = true }, "None");
            APM_M2_RB_Threshold_Offset.CheckedChanged += APM_M2_RB_Threshold_CheckedChanged;
            APM_M2_Panel_Threshold = Put(APM_M2_GB_Threshold, new Panel { Size = new Size(100, 20), Enabled = false });
            var Qs = Box(Mode, "Quick setup", 300, 120);
            APM_Micro_CtrlB_QS_Uni_V = Put(Qs, new Button(), "0-10 V", 120);
            APM_Micro_CtrlB_QS_Bi_V = Put(Qs, new Button(), "+/-10 V", 120);
            APM_Micro_CtrlB_QS_Uni_mA = Put(Qs, new Button(), "4-20 mA", 120);
            APM_Micro_CtrlB_QS_Bi_mA = Put(Qs, new Button(), "10-50 mA", 120);
            APM_Micro_CtrlB_QS_Uni_uA = Put(Qs, new Button(), "0-200 uA", 120);
            APM_Micro_CtrlB_QS_Bi_uA = Put(Qs, new Button(), "+/-200 uA", 120);
            APM_Micro_CtrlB_QS_Uni_V.Click += APM_Micro_CtrlB_QS_Uni_V_Click;
            APM_Micro_CtrlB_QS_Bi_V.Click += APM_Micro_CtrlB_QS_Bi_V_Click;
            APM_Micro_CtrlB_QS_Uni_mA.Click += APM_Micro_CtrlB_QS_Uni_mA_Click;
            APM_Micro_CtrlB_QS_Bi_mA.Click += APM_Micro_CtrlB_QS_Bi_mA_Click;
            APM_Micro_CtrlB_QS_Uni_uA.Click += APM_Micro_CtrlB_QS_Uni_uA_Click;
            APM_Micro_CtrlB_QS_Bi_uA.Click += APM_Micro_CtrlB_QS_Bi_uA_Click;

            // Response and intensity.
            var Resp = Page(TabControl1, "Response");
            Track_Resp_Alarm = Track(Resp, "Alarm response", 0, 15, out LB_Resp_Alarm_Value);
            Track_Resp_Bar = Track(Resp, "Bar response", 0, 15, out LB_Resp_Bar_Value);
            Track_Resp_Digit = Track(Resp, "Digit response", 0, 15, out LB_Resp_Digit_Value);
            LB_Resp_Peak = Put(Resp, new Label(), "Peak");
            GB_Resp_Peak = Box(Resp, "Peak response", 400, 70);
            Track_Resp_Peak = Track(GB_Resp_Peak, "", 0, 8, out LB_Resp_Peak_Value);
            Track_Gen_Intensity = Track(Resp, "Intensity", 0, 100, out LB_Gen_Intensity);
            Track_Gen_Alarm_Intensity = Track(Resp, "Alarm intensity", 0, 100, out LB_Gen_Alarm_Intensity);
            foreach (var t in new[] { Track_Resp_Alarm, Track_Resp_Bar, Track_Resp_Digit, Track_Resp_Peak, Track_Gen_Intensity, Track_Gen_Alarm_Intensity })
                t.ValueChanged += Track_Resp_ValueChanged;

            // Alarms: each of TC_Alm's tabs holds its alarm's controls.
            var Alm = Page(TabControl1, "Alarms");
            var AlmS = Box(Alm, "Alarm", 300, 60);
            RB_Alm_S_Enable = Put(AlmS, new RadioButton(), "Enable");
            Put(AlmS, new RadioButton { Checked = true }, "Disable");
            RB_Alm_S_Enable.CheckedChanged += RB_Alm_1_S_CheckedChanged;
            var Pics = new PictureBox[10];
            for (int i = 0; i < 10; i++)
                Pics[i] = Put(AlmS, new PictureBox { Size = new Size(12, 12), BackColor = Color.Red, Visible = false });
            PicB_Alm_1_Stat = Pics[0]; PicB_Alm_2_Stat = Pics[1]; PicB_Alm_3_Stat = Pics[2]; PicB_Alm_4_Stat = Pics[3]; PicB_Alm_5_Stat = Pics[4];
            PicB_Alm_6_Stat = Pics[5]; PicB_Alm_7_Stat = Pics[6]; PicB_Alm_8_Stat = Pics[7]; PicB_Alm_9_Stat = Pics[8]; PicB_Alm_10_Stat = Pics[9];
            LB_Alm_T = Put(Alm, new Label { Enabled = false }, "Type");
            GB_Alm_T = Box(Alm, "Type", 600, 310);
            GB_Alm_T.Enabled = false;
            TC_Alm = new TabControl { Size = new Size(580, 280) };
            Put(GB_Alm_T, TC_Alm);
            var Alm1 = Page(TC_Alm, "Alarm 1");
            RadioButton27 = Radio(Alm1, "Set points", out RadioButton31, out RadioButton32, out RadioButton33);
            var Relay1 = Box(Alm1, "Relay", 260, 50);
            RadioButton11 = Put(Relay1, new RadioButton(), "RadioButton11");
            RadioButton12 = Put(Relay1, new RadioButton(), "RadioButton12");
            TextBox6 = Put(Alm1, new TextBox(), null, 70);
            TextBox5 = Put(Alm1, new TextBox(), null, 70);
            TrackBar2 = Track(Alm1, "Hysteresis", 0, 20, out TrackBar2Label);
            CheckBox11 = Put(Alm1, new CheckBox(), "Dynamic set points");
            TextBox15 = Put(Alm1, new TextBox(), null, 60);
            TextBox16 = Put(Alm1, new TextBox(), null, 60);
            TextBox17 = Put(Alm1, new TextBox(), null, 60);
            TextBox18 = Put(Alm1, new TextBox(), null, 60);
            var Alm2 = Page(TC_Alm, "Alarm 2");
            RadioButton34 = Radio(Alm2, "Set points", out RadioButton35, out RadioButton36, out RadioButton37);
            var Relay2 = Box(Alm2, "Relay", 260, 50);
            RadioButton9 = Put(Relay2, new RadioButton(), "RadioButton9");
            RadioButton10 = Put(Relay2, new RadioButton(), "RadioButton10");
            TextBox8 = Put(Alm2, new TextBox(), null, 70);
            TextBox7 = Put(Alm2, new TextBox(), null, 70);
            TrackBar3 = Track(Alm2, "Hysteresis", 0, 20, out TrackBar3Label);
            TC_Alm.SelectedIndexChanged += TC_Alm_SelectedIndexChanged;
            LB_Alm_A = Put(Alm, new Label { Enabled = false }, "Action");
            GB_Alm_A = Box(Alm, "Action", 600, 60);
            GB_Alm_A.Enabled = false;
            CB_Alm_A_OP_1_Enab = Put(GB_Alm_A, new CheckBox(), "Switch output OP1", 250);
            CB_Alm_A_OP_2_Enab = Put(GB_Alm_A, new CheckBox(), "Switch output OP2", 250);

            // Outputs.
            var Outs = Page(TabControl1, "Outputs");
            RB_Outputs_Type_1_Ana = Output(Outs, 1, out LB_Outputs_Range_1, out GB_Outputs_Range_1, out LB_Outputs_Digital_1, out GB_Outputs_Digital_1);
            RB_Outputs_Type_1_Ana.CheckedChanged += RB_Outputs_Type_1_CheckedChanged;
            RB_Outputs_Type_2_Ana = Output(Outs, 2, out LB_Outputs_Range_2, out GB_Outputs_Range_2, out LB_Outputs_Digital_2, out GB_Outputs_Digital_2);
            RB_Outputs_Type_2_Ana.CheckedChanged += RB_Outputs_Type_2_CheckedChanged;

            // Scaling.
            var Scl = Page(TabControl1, "Scaling");
            var SclType = Box(Scl, "Scaling", 900, 50);
            RB_Scale_None = Put(SclType, new RadioButton(), "None");
            RB_Scale_SO = Put(SclType, new RadioButton(), "Scale and offset", 150);
            RB_Scale_Lin = Put(SclType, new RadioButton { Checked = true }, "Linear");
            foreach (var r in new[] { RB_Scale_None, RB_Scale_SO, RB_Scale_Lin })
                r.CheckedChanged += RB_Scale_CheckedChanged;
            LB_Scale_SO = Put(Scl, new Label { Enabled = false }, "Scale and offset");
            Panel_Scale_SO = Put(Scl, new FlowLayoutPanel { Size = new Size(700, 60), BorderStyle = BorderStyle.FixedSingle, Enabled = false });
            LB_Scale_Lin = Put(Scl, new Label(), "Linear");
            Panel_Scale_Lin = Put(Scl, new FlowLayoutPanel { Size = new Size(420, 400), AutoScroll = true, BorderStyle = BorderStyle.FixedSingle });
            Track_Scale_NoDataPnts = Put(Panel_Scale_Lin, new TrackBar { Minimum = 2, Maximum = 20, Value = 20, Width = 300 });
            Track_Scale_NoDataPnts.Scroll += Track_Scale_NoDataPnts_Scroll;
            CtrlB_Scale_Lin_Reset = Put(Panel_Scale_Lin, new Button(), "Reset");
            CtrlB_Scale_Lin_Reset.Click += CtrlB_Scale_Lin_Reset_Click;
            var Labs = new Label[20];
            var Ins = new TextBox[20];
            var Outputs = new TextBox[20];
            for (int i = 0; i < 20; i++)
            {
                Labs[i] = Put(Panel_Scale_Lin, new Label(), "Point " + (i + 1), 100);
                Ins[i] = Put(Panel_Scale_Lin, new TextBox(), null, 100);
                Outputs[i] = Put(Panel_Scale_Lin, new TextBox(), null, 100);
                ((FlowLayoutPanel)Panel_Scale_Lin).SetFlowBreak(Outputs[i], true);
                Ins[i].TextChanged += Lin_InOut_TextChanged;
                Outputs[i].TextChanged += Lin_InOut_TextChanged;
            }
            Lin_Lab_0 = Labs[0]; Lin_Lab_1 = Labs[1]; Lin_Lab_2 = Labs[2]; Lin_Lab_3 = Labs[3]; Lin_Lab_4 = Labs[4];
            Lin_Lab_5 = Labs[5]; Lin_Lab_6 = Labs[6]; Lin_Lab_7 = Labs[7]; Lin_Lab_8 = Labs[8]; Lin_Lab_9 = Labs[9];
            Lin_Lab_10 = Labs[10]; Lin_Lab_11 = Labs[11]; Lin_Lab_12 = Labs[12]; Lin_Lab_13 = Labs[13]; Lin_Lab_14 = Labs[14];
            Lin_Lab_15 = Labs[15]; Lin_Lab_16 = Labs[16]; Lin_Lab_17 = Labs[17]; Lin_Lab_18 = Labs[18]; Lin_Lab_19 = Labs[19];
            Lin_In_0 = Ins[0]; Lin_In_1 = Ins[1]; Lin_In_2 = Ins[2]; Lin_In_3 = Ins[3]; Lin_In_4 = Ins[4];
            Lin_In_5 = Ins[5]; Lin_In_6 = Ins[6]; Lin_In_7 = Ins[7]; Lin_In_8 = Ins[8]; Lin_In_9 = Ins[9];
            Lin_In_10 = Ins[10]; Lin_In_11 = Ins[11]; Lin_In_12 = Ins[12]; Lin_In_13 = Ins[13]; Lin_In_14 = Ins[14];
            Lin_In_15 = Ins[15]; Lin_In_16 = Ins[16]; Lin_In_17 = Ins[17]; Lin_In_18 = Ins[18]; Lin_In_19 = Ins[19];
            Lin_Out_0 = Outputs[0]; Lin_Out_1 = Outputs[1]; Lin_Out_2 = Outputs[2]; Lin_Out_3 = Outputs[3]; Lin_Out_4 = Outputs[4];
            Lin_Out_5 = Outputs[5]; Lin_Out_6 = Outputs[6]; Lin_Out_7 = Outputs[7]; Lin_Out_8 = Outputs[8]; Lin_Out_9 = Outputs[9];
            Lin_Out_10 = Outputs[10]; Lin_Out_11 = Outputs[11]; Lin_Out_12 = Outputs[12]; Lin_Out_13 = Outputs[13]; Lin_Out_14 = Outputs[14];
            Lin_Out_15 = Outputs[15]; Lin_Out_16 = Outputs[16]; Lin_Out_17 = Outputs[17]; Lin_Out_18 = Outputs[18]; Lin_Out_19 = Outputs[19];
            var Graph = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, Size = new Size(320, 400) };
            Put(Scl, Graph);
            Label29 = Put(Graph, new Label(), "Output");
            Panel_Scale_Lin_Graph = Put(Graph, new Panel { Size = new Size(300, 240), BorderStyle = BorderStyle.FixedSingle, BackColor = Color.White });
            Panel_Scale_Lin_Graph.Paint += Panel_Scale_Lin_Graph_Paint;
            Label30 = Put(Graph, new Label(), "Input");
            Label42 = Put(Graph, new Label { ForeColor = Color.Red, Visible = false }, "Inputs must rise", 300);
            Label74 = Put(Graph, new Label { ForeColor = Color.Red, Visible = false }, "Linear table not valid", 300);

            // Calibration.
            var Cal = Page(TabControl1, "Calibration");
            for (int n = 12; n <= 52; n++)
            {
                var Caption = GetType().GetField("_LB_Cal_" + n, BindingFlags.Instance | BindingFlags.NonPublic);
                var Value = GetType().GetField("_TB_Cal_" + n, BindingFlags.Instance | BindingFlags.NonPublic);
                if (Caption != null)
                    Caption.SetValue(this, Put(Cal, new Label { Name = "LB_Cal_" + n }, "Cal " + n, 60));
                if (Value != null)
                    Value.SetValue(this, Put(Cal, new TextBox { Name = "TB_Cal_" + n, Text = "0" }, null, 80));
            }
            var Serial = Box(Cal, "Serial number", 400, 50);
            TB_Cal_M_SN1 = Put(Serial, new TextBox { Text = "0" }, null, 50);
            TB_Cal_M_SN2 = Put(Serial, new TextBox { Text = "0" }, null, 50);
            TB_Cal_M_SN3 = Put(Serial, new TextBox { Text = "0" }, null, 50);
            TB_Cal_M_SN4 = Put(Serial, new TextBox { Text = "0" }, null, 50);
            CtrlB_Cal_WriteCal = Put(Cal, new Button(), "Write calibration", 140);
            CtrlB_Cal_Ram2Rom = Put(Cal, new Button { Enabled = false }, "Ram to Rom", 140);
            CtrlB_Cal_StoreCal = Put(Cal, new Button(), "Store to file", 140);
            CtrlB_Cal_LoadCal = Put(Cal, new Button(), "Load from file", 140);
            CtrlB_Cal_WriteCal.Click += CtrlB_Cal_WriteCal_Click;
            CtrlB_Cal_Ram2Rom.Click += CtrlB_Cal_Ram2Rom_Click;
            CtrlB_Cal_StoreCal.Click += CtrlB_Cal_StoreCal_Click;
            CtrlB_Cal_LoadCal.Click += CtrlB_Cal_LoadCal_Click;

            // Modbus registers.
            TabPageModbusReg = new TabPage("Modbus");
            TabControl1.TabPages.Add(TabPageModbusReg);
            TabPageModbusReg.Enter += TabPageModbusReg_Enter;
            TabPageModbusReg.Leave += TabPageModbusReg_Leave;

            // Settings: the rest of the configuration image.
            var Set = Page(TabControl1, "Settings");
            RadioButton8 = Radio(Set, "Input", out RadioButton7, out RadioButton5, out RadioButton6);
            TrackBar1 = Track(Set, "Input level", 0, 255, out TrackBar1Label);
            var Thermo = Box(Set, "Thermocouple", 420, 50);
            RB_Thermo_Type_B = Put(Thermo, new RadioButton(), "B"); RB_Thermo_Type_E = Put(Thermo, new RadioButton(), "E");
            RB_Thermo_Type_J = Put(Thermo, new RadioButton(), "J"); RB_Thermo_Type_K = Put(Thermo, new RadioButton(), "K");
            RB_Thermo_Type_N = Put(Thermo, new RadioButton(), "N"); RB_Thermo_Type_R = Put(Thermo, new RadioButton(), "R");
            RB_Thermo_Type_S = Put(Thermo, new RadioButton(), "S"); RB_Thermo_Type_T = Put(Thermo, new RadioButton(), "T");
            foreach (Control c in Inner(Thermo).Controls) c.Width = 40;
            var Nrf = Box(Set, "Mains", 200, 50);
            RB_NRF_50 = Put(Nrf, new RadioButton(), "50 Hz", 80);
            RB_NRF_60 = Put(Nrf, new RadioButton(), "60 Hz", 80);
            RB_DP0 = Radio(Set, "Decimal point", out RB_DP1, out RB_DP2, out RB_DP3);
            var Units = Box(Set, "Units", 200, 50);
            RB_U_C = Put(Units, new RadioButton(), "C", 60);
            RB_U_F = Put(Units, new RadioButton(), "F", 60);
            CheckBox7 = Put(Set, new CheckBox(), "CheckBox7");
            CheckBox8 = Put(Set, new CheckBox(), "CheckBox8");
            CheckBox9 = Put(Set, new CheckBox(), "Custom units");
            CheckBox10 = Put(Set, new CheckBox(), "Symmetric range");
            TextBox2 = Put(Set, new TextBox(), null, 70);
            TextBox1 = Put(Set, new TextBox(), null, 70);
            TrackBar4 = Track(Set, "TrackBar4", 0, 15, out TrackBar4Label);
            TrackBar5 = Track(Set, "TrackBar5", 0, 15, out TrackBar5Label);
            TrackBar6 = Track(Set, "TrackBar6", 0, 15, out TrackBar6Label);
            TrackBar7 = Track(Set, "TrackBar7", 0, 8, out TrackBar7Label);
            var Op1 = Box(Set, "Readout 1", 900, 140);
            TextOp1 = Put(Op1, new TextBox(), null, 60);
            RadioButton19 = Put(Box(Op1, "", 200, 45), new RadioButton(), "RadioButton19");
            RadioButton20 = Put(RadioButton19.Parent, new RadioButton(), "RadioButton20");
            RadioButton21 = Put(Box(Op1, "", 200, 45), new RadioButton(), "RadioButton21");
            RadioButton22 = Put(RadioButton21.Parent, new RadioButton(), "RadioButton22");
            RadioButton23 = Radio(Op1, "", out RadioButton24, out RadioButton25, out RadioButton26);
            CheckBox1 = Put(Op1, new CheckBox(), "CheckBox1");
            CheckBox2 = Put(Op1, new CheckBox(), "CheckBox2");
            CheckBox3 = Put(Op1, new CheckBox(), "CheckBox3");
            TrackBar8 = Track(Op1, "Level", 0, 255, out TrackBar8Label);
            TextBox9 = Put(Op1, new TextBox(), null, 70);
            TextBox10 = Put(Op1, new TextBox(), null, 70);
            var Op2 = Box(Set, "Readout 2", 900, 140);
            TextOp2 = Put(Op2, new TextBox(), null, 60);
            RadioButton49 = Put(Box(Op2, "", 200, 45), new RadioButton(), "RadioButton49");
            RadioButton50 = Put(RadioButton49.Parent, new RadioButton(), "RadioButton50");
            RadioButton45 = Put(Box(Op2, "", 200, 45), new RadioButton(), "RadioButton45");
            RadioButton46 = Put(RadioButton45.Parent, new RadioButton(), "RadioButton46");
            RadioButton41 = Radio(Op2, "", out RadioButton42, out RadioButton43, out RadioButton44);
            CheckBox6 = Put(Op2, new CheckBox(), "CheckBox6");
            CheckBox5 = Put(Op2, new CheckBox(), "CheckBox5");
            CheckBox4 = Put(Op2, new CheckBox(), "CheckBox4");
            TrackBar9 = Track(Op2, "Level", 0, 255, out TrackBar9Label);
            TextBox12 = Put(Op2, new TextBox(), null, 70);
            TextBox11 = Put(Op2, new TextBox(), null, 70);
            foreach (var t in new[] { TrackBar1, TrackBar2, TrackBar3, TrackBar4, TrackBar5, TrackBar6, TrackBar7, TrackBar8, TrackBar9 })
                t.Scroll += (s, e) => Functions.UpdateScrollBarValues();
        }

        /// <summary>
        /// Each page gets one fill-docked flow panel as its first child, and Inner depends on it.
        /// The Modbus page is made without one, so Put must not be aimed at it.
        /// </summary>
        private static TabPage Page(TabControl Tabs, string Text)
        {
            var P = new TabPage(Text) { AutoScroll = true };
            Tabs.TabPages.Add(P);
            P.Controls.Add(new FlowLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true });
            return P;
        }

        // Controls go into a tab page's or group box's flow panel.
        private static Control Inner(Control Parent) => Parent is TabPage || Parent is GroupBox ? Parent.Controls[0] : Parent;

        /// <summary>
        /// A width above zero fixes the width. Otherwise a control given text is auto-sized, and a
        /// control with neither keeps its default size. The control is returned so one call can
        /// both place it and store it in a field.
        /// </summary>
        private static T Put<T>(Control Parent, T C, string Text = null, int Width = 0) where T : Control
        {
            if (Text != null) C.Text = Text;
            if (Width > 0) C.Width = Width;
            else if (Text != null) C.AutoSize = true;
            Inner(Parent).Controls.Add(C);
            return C;
        }

        /// <summary>
        /// The flow panel is added first so that Inner finds it at index 0. The box is then placed
        /// through Put with no text or width, so it keeps its given size.
        /// </summary>
        private static GroupBox Box(Control Parent, string Text, int Width, int Height)
        {
            var G = new GroupBox { Text = Text, Size = new Size(Width, Height) };
            G.Controls.Add(new FlowLayoutPanel { Dock = DockStyle.Fill });
            return Put(Parent, G);
        }

        // Four radio buttons of one group, in their own box so that they exclude only each other.
        private static RadioButton Radio(Control Parent, string Text, out RadioButton B, out RadioButton C, out RadioButton D)
        {
            // The buttons get no text. The first one is returned, and the other three come back
            // through the out parameters in order.
            var G = Box(Parent, Text, 420, 50);
            var A = Put(G, new RadioButton { Width = 90 });
            B = Put(G, new RadioButton { Width = 90 });
            C = Put(G, new RadioButton { Width = 90 });
            D = Put(G, new RadioButton { Width = 90 });
            return A;
        }

        private static TrackBar Track(Control Parent, string Text, int Minimum, int Maximum, out Label Value)
        {
            // An empty caption places no caption label. The value label starts blank and 80 wide.
            if (Text != "") Put(Parent, new Label(), Text, 110);
            var T = Put(Parent, new TrackBar { Minimum = Minimum, Maximum = Maximum, Width = 200 });
            Value = Put(Parent, new Label(), "", 80);
            return T;
        }

        private static RadioButton Output(Control Parent, int n, out Label RangeLabel, out GroupBox Range, out Label DigitalLabel, out GroupBox Digital)
        {
            // Digital starts checked, the range label and box start disabled, and the digital
            // label and box stay enabled. Only the analogue button is returned, so the caller can
            // hook its CheckedChanged.
            var Type = Box(Parent, "Output " + n, 900, 50);
            var Ana = Put(Type, new RadioButton(), "Analogue");
            Put(Type, new RadioButton { Checked = true }, "Digital");
            RangeLabel = Put(Parent, new Label { Enabled = false }, "Range " + n);
            Range = Box(Parent, "Range " + n, 300, 60);
            Range.Enabled = false;
            DigitalLabel = Put(Parent, new Label(), "Digital " + n);
            Digital = Box(Parent, "Digital " + n, 300, 60);
            return Ana;
        }
    }
}
