namespace BiometrizeUI
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Button btn_finish;
        private System.Windows.Forms.Button btn_cancel;
        private System.Windows.Forms.TabPage tab_about;
        private System.Windows.Forms.GroupBox gpb_about;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lbl_aboutCalrilix;
        private System.Windows.Forms.PictureBox ptb_about;
        private System.Windows.Forms.TabPage tab_config;
        private System.Windows.Forms.GroupBox groupBox7;
        private System.Windows.Forms.Button btn_saveFingerPReader;
        private System.Windows.Forms.ComboBox combo_barCode;
        private System.Windows.Forms.GroupBox groupBox6;
        private System.Windows.Forms.Button btn_SaveConfigSign;
        private System.Windows.Forms.ComboBox combo_signPad;
        private System.Windows.Forms.GroupBox groupBox5;
        private System.Windows.Forms.Button btn_SaveConfig;
        private AForge.Controls.VideoSourcePlayer videoCamConf;
        private System.Windows.Forms.ComboBox combo_Resolutions;
        private System.Windows.Forms.ComboBox combo_DeviceList;
        private System.Windows.Forms.TabPage tab_barCode;
        private System.Windows.Forms.TextBox txt_Birthdate;
        private System.Windows.Forms.TextBox txt_RH;
        private System.Windows.Forms.TextBox txt_Gender;
        private System.Windows.Forms.TextBox txt_Identification;
        private System.Windows.Forms.TextBox txt_LastName1;
        private System.Windows.Forms.TextBox txt_Name2;
        private System.Windows.Forms.TextBox txt_LastName2;
        private System.Windows.Forms.TextBox txt_Name1;
        private System.Windows.Forms.Label lbl_Birthdate;
        private System.Windows.Forms.Label lbl_RH;
        private System.Windows.Forms.Label lbl_Gender;
        private System.Windows.Forms.Label lbl_Identification;
        private System.Windows.Forms.Label lbl_LastName1;
        private System.Windows.Forms.Button btn_CodeBarCapture;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label lbl_Name2;
        private System.Windows.Forms.Label lbl_Name1;
        private System.Windows.Forms.TabPage tab_sign;
        private System.Windows.Forms.Button btn_captureSign;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.PictureBox ptb_sign;
        private System.Windows.Forms.TabPage tab_facial;
        private System.Windows.Forms.Button btn_takeImage;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.PictureBox ptb_IdentifyImage;
        private System.Windows.Forms.GroupBox groupBox2;
        private AForge.Controls.VideoSourcePlayer videoCamIdentify;
        private System.Windows.Forms.TabPage tab_enroll;
        private System.Windows.Forms.GroupBox gpb_secondFinger;
        private System.Windows.Forms.Label lbl_secondFinger;
        private System.Windows.Forms.PictureBox ptb_secondFinger;
        private System.Windows.Forms.CheckBox chb_secondFinger;
        private System.Windows.Forms.GroupBox gpb_firstFinger;
        private System.Windows.Forms.Label lbl_firstFinger;
        private System.Windows.Forms.PictureBox ptb_firstFinger;
        private System.Windows.Forms.CheckBox chb_firstFinger;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button btn_enroll;
        private System.Windows.Forms.ComboBox combo_FingerList;
        private System.Windows.Forms.PictureBox ptb_FingerPrint;
        private System.Windows.Forms.ListView listView1;
        private System.Windows.Forms.TabControl tab_Control;

        /// <summary>
        /// Clean any resources used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be discarded; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code

        // <summary>
        // Required method for Designer support - do not modify
        // the contents of this method with the code editor.
        // </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.btn_finish = new System.Windows.Forms.Button();
            this.btn_cancel = new System.Windows.Forms.Button();
            this.tab_about = new System.Windows.Forms.TabPage();
            this.ptb_about = new System.Windows.Forms.PictureBox();
            this.gpb_about = new System.Windows.Forms.GroupBox();
            this.lbl_aboutCalrilix = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.tab_config = new System.Windows.Forms.TabPage();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.combo_DeviceList = new System.Windows.Forms.ComboBox();
            this.combo_Resolutions = new System.Windows.Forms.ComboBox();
            this.videoCamConf = new AForge.Controls.VideoSourcePlayer();
            this.btn_SaveConfig = new System.Windows.Forms.Button();
            this.groupBox6 = new System.Windows.Forms.GroupBox();
            this.combo_signPad = new System.Windows.Forms.ComboBox();
            this.btn_SaveConfigSign = new System.Windows.Forms.Button();
            this.groupBox7 = new System.Windows.Forms.GroupBox();
            this.combo_barCode = new System.Windows.Forms.ComboBox();
            this.btn_saveFingerPReader = new System.Windows.Forms.Button();
            this.tab_barCode = new System.Windows.Forms.TabPage();
            this.txt_Name1 = new System.Windows.Forms.TextBox();
            this.txt_LastName2 = new System.Windows.Forms.TextBox();
            this.txt_Name2 = new System.Windows.Forms.TextBox();
            this.lbl_Name1 = new System.Windows.Forms.Label();
            this.lbl_Name2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.btn_CodeBarCapture = new System.Windows.Forms.Button();
            this.lbl_LastName1 = new System.Windows.Forms.Label();
            this.txt_LastName1 = new System.Windows.Forms.TextBox();
            this.lbl_Identification = new System.Windows.Forms.Label();
            this.txt_Identification = new System.Windows.Forms.TextBox();
            this.lbl_Gender = new System.Windows.Forms.Label();
            this.txt_Gender = new System.Windows.Forms.TextBox();
            this.lbl_RH = new System.Windows.Forms.Label();
            this.txt_RH = new System.Windows.Forms.TextBox();
            this.lbl_Birthdate = new System.Windows.Forms.Label();
            this.txt_Birthdate = new System.Windows.Forms.TextBox();
            this.tab_sign = new System.Windows.Forms.TabPage();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.ptb_sign = new System.Windows.Forms.PictureBox();
            this.btn_captureSign = new System.Windows.Forms.Button();
            this.tab_facial = new System.Windows.Forms.TabPage();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.videoCamIdentify = new AForge.Controls.VideoSourcePlayer();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.ptb_IdentifyImage = new System.Windows.Forms.PictureBox();
            this.btn_takeImage = new System.Windows.Forms.Button();
            this.tab_enroll = new System.Windows.Forms.TabPage();
            this.listView1 = new System.Windows.Forms.ListView();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.ptb_FingerPrint = new System.Windows.Forms.PictureBox();
            this.combo_FingerList = new System.Windows.Forms.ComboBox();
            this.btn_enroll = new System.Windows.Forms.Button();
            this.gpb_firstFinger = new System.Windows.Forms.GroupBox();
            this.chb_firstFinger = new System.Windows.Forms.CheckBox();
            this.ptb_firstFinger = new System.Windows.Forms.PictureBox();
            this.lbl_firstFinger = new System.Windows.Forms.Label();
            this.gpb_secondFinger = new System.Windows.Forms.GroupBox();
            this.chb_secondFinger = new System.Windows.Forms.CheckBox();
            this.ptb_secondFinger = new System.Windows.Forms.PictureBox();
            this.lbl_secondFinger = new System.Windows.Forms.Label();
            this.tab_Control = new System.Windows.Forms.TabControl();
            this.tab_about.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_about)).BeginInit();
            this.gpb_about.SuspendLayout();
            this.tab_config.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.groupBox6.SuspendLayout();
            this.groupBox7.SuspendLayout();
            this.tab_barCode.SuspendLayout();
            this.tab_sign.SuspendLayout();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_sign)).BeginInit();
            this.tab_facial.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_IdentifyImage)).BeginInit();
            this.tab_enroll.SuspendLayout();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_FingerPrint)).BeginInit();
            this.gpb_firstFinger.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_firstFinger)).BeginInit();
            this.gpb_secondFinger.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_secondFinger)).BeginInit();
            this.tab_Control.SuspendLayout();
            this.SuspendLayout();
            // 
            // btn_finish
            // 
            this.btn_finish.Location = new System.Drawing.Point(491, 523);
            this.btn_finish.Name = "btn_finish";
            this.btn_finish.Size = new System.Drawing.Size(101, 33);
            this.btn_finish.TabIndex = 5;
            this.btn_finish.Text = "Finalizar";
            this.btn_finish.UseVisualStyleBackColor = true;
            this.btn_finish.Click += new System.EventHandler(this.btn_finish_Click);
            // 
            // btn_cancel
            // 
            this.btn_cancel.Location = new System.Drawing.Point(620, 523);
            this.btn_cancel.Name = "btn_cancel";
            this.btn_cancel.Size = new System.Drawing.Size(101, 33);
            this.btn_cancel.TabIndex = 6;
            this.btn_cancel.Text = "Cancelar";
            this.btn_cancel.UseVisualStyleBackColor = true;
            this.btn_cancel.Click += new System.EventHandler(this.btn_cancel_Click);
            // 
            // tab_about
            // 
            this.tab_about.Controls.Add(this.gpb_about);
            this.tab_about.Controls.Add(this.ptb_about);
            this.tab_about.Location = new System.Drawing.Point(4, 22);
            this.tab_about.Name = "tab_about";
            this.tab_about.Size = new System.Drawing.Size(730, 540);
            this.tab_about.TabIndex = 6;
            this.tab_about.Text = "Acerca de";
            this.tab_about.UseVisualStyleBackColor = true;
            // 
            // ptb_about
            // 
            this.ptb_about.Image = ((System.Drawing.Image)(resources.GetObject("ptb_about.Image")));
            this.ptb_about.Location = new System.Drawing.Point(122, 182);
            this.ptb_about.Name = "ptb_about";
            this.ptb_about.Size = new System.Drawing.Size(132, 131);
            this.ptb_about.TabIndex = 0;
            this.ptb_about.TabStop = false;
            // 
            // gpb_about
            // 
            this.gpb_about.Controls.Add(this.label4);
            this.gpb_about.Controls.Add(this.label2);
            this.gpb_about.Controls.Add(this.label1);
            this.gpb_about.Controls.Add(this.lbl_aboutCalrilix);
            this.gpb_about.Location = new System.Drawing.Point(333, 166);
            this.gpb_about.Name = "gpb_about";
            this.gpb_about.Size = new System.Drawing.Size(277, 191);
            this.gpb_about.TabIndex = 1;
            this.gpb_about.TabStop = false;
            this.gpb_about.Text = "Acerca de";
            // 
            // lbl_aboutCalrilix
            // 
            this.lbl_aboutCalrilix.AutoSize = true;
            this.lbl_aboutCalrilix.Location = new System.Drawing.Point(6, 53);
            this.lbl_aboutCalrilix.Name = "lbl_aboutCalrilix";
            this.lbl_aboutCalrilix.Size = new System.Drawing.Size(124, 13);
            this.lbl_aboutCalrilix.TabIndex = 0;
            this.lbl_aboutCalrilix.Text = "Calrilix Colombia S.A.S";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(6, 78);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(243, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Calle Ejemplo 1 No. 00-00 (Ciudad-País)";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(6, 102);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(79, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "+00-0-5550100";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(6, 125);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(109, 13);
            this.label4.TabIndex = 3;
            this.label4.Text = "ventas@empresa.example";
            // 
            // tab_config
            // 
            this.tab_config.Controls.Add(this.groupBox7);
            this.tab_config.Controls.Add(this.groupBox6);
            this.tab_config.Controls.Add(this.groupBox5);
            this.tab_config.Location = new System.Drawing.Point(4, 22);
            this.tab_config.Name = "tab_config";
            this.tab_config.Size = new System.Drawing.Size(730, 540);
            this.tab_config.TabIndex = 4;
            this.tab_config.Text = "Configuración";
            this.tab_config.UseVisualStyleBackColor = true;
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.btn_SaveConfig);
            this.groupBox5.Controls.Add(this.videoCamConf);
            this.groupBox5.Controls.Add(this.combo_Resolutions);
            this.groupBox5.Controls.Add(this.combo_DeviceList);
            this.groupBox5.Location = new System.Drawing.Point(27, 32);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(353, 447);
            this.groupBox5.TabIndex = 0;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "Camara";
            // 
            // combo_DeviceList
            // 
            this.combo_DeviceList.FormattingEnabled = true;
            this.combo_DeviceList.Location = new System.Drawing.Point(38, 322);
            this.combo_DeviceList.Name = "combo_DeviceList";
            this.combo_DeviceList.Size = new System.Drawing.Size(185, 21);
            this.combo_DeviceList.TabIndex = 1;
            this.combo_DeviceList.SelectedIndexChanged += new System.EventHandler(this.combo_DeviceList_SelectedIndexChanged);
            // 
            // combo_Resolutions
            // 
            this.combo_Resolutions.FormattingEnabled = true;
            this.combo_Resolutions.Location = new System.Drawing.Point(38, 376);
            this.combo_Resolutions.Name = "combo_Resolutions";
            this.combo_Resolutions.Size = new System.Drawing.Size(185, 21);
            this.combo_Resolutions.TabIndex = 2;
            this.combo_Resolutions.SelectedIndexChanged += new System.EventHandler(this.combo_Resolutions_SelectedIndexChanged);
            // 
            // videoCamConf
            // 
            this.videoCamConf.Location = new System.Drawing.Point(24, 19);
            this.videoCamConf.Name = "videoCamConf";
            this.videoCamConf.Size = new System.Drawing.Size(304, 257);
            this.videoCamConf.TabIndex = 3;
            this.videoCamConf.Text = "videoSourcePlayer2";
            this.videoCamConf.VideoSource = null;
            // 
            // btn_SaveConfig
            // 
            this.btn_SaveConfig.Location = new System.Drawing.Point(253, 351);
            this.btn_SaveConfig.Name = "btn_SaveConfig";
            this.btn_SaveConfig.Size = new System.Drawing.Size(75, 23);
            this.btn_SaveConfig.TabIndex = 4;
            this.btn_SaveConfig.Text = "Guardar";
            this.btn_SaveConfig.UseVisualStyleBackColor = true;
            this.btn_SaveConfig.Click += new System.EventHandler(this.btn_SaveConfig_Click);
            // 
            // groupBox6
            // 
            this.groupBox6.Controls.Add(this.btn_SaveConfigSign);
            this.groupBox6.Controls.Add(this.combo_signPad);
            this.groupBox6.Location = new System.Drawing.Point(433, 42);
            this.groupBox6.Name = "groupBox6";
            this.groupBox6.Size = new System.Drawing.Size(239, 203);
            this.groupBox6.TabIndex = 1;
            this.groupBox6.TabStop = false;
            this.groupBox6.Text = "Pad de firma";
            // 
            // combo_signPad
            // 
            this.combo_signPad.FormattingEnabled = true;
            this.combo_signPad.Location = new System.Drawing.Point(62, 48);
            this.combo_signPad.Name = "combo_signPad";
            this.combo_signPad.Size = new System.Drawing.Size(121, 21);
            this.combo_signPad.TabIndex = 0;
            // 
            // btn_SaveConfigSign
            // 
            this.btn_SaveConfigSign.Location = new System.Drawing.Point(86, 144);
            this.btn_SaveConfigSign.Name = "btn_SaveConfigSign";
            this.btn_SaveConfigSign.Size = new System.Drawing.Size(75, 23);
            this.btn_SaveConfigSign.TabIndex = 5;
            this.btn_SaveConfigSign.Text = "Guardar";
            this.btn_SaveConfigSign.UseVisualStyleBackColor = true;
            this.btn_SaveConfigSign.Click += new System.EventHandler(this.btn_SaveConfigSign_Click);
            // 
            // groupBox7
            // 
            this.groupBox7.Controls.Add(this.btn_saveFingerPReader);
            this.groupBox7.Controls.Add(this.combo_barCode);
            this.groupBox7.Location = new System.Drawing.Point(433, 262);
            this.groupBox7.Name = "groupBox7";
            this.groupBox7.Size = new System.Drawing.Size(239, 203);
            this.groupBox7.TabIndex = 6;
            this.groupBox7.TabStop = false;
            this.groupBox7.Text = "Lector de código de barras";
            // 
            // combo_barCode
            // 
            this.combo_barCode.FormattingEnabled = true;
            this.combo_barCode.Location = new System.Drawing.Point(62, 48);
            this.combo_barCode.Name = "combo_barCode";
            this.combo_barCode.Size = new System.Drawing.Size(121, 21);
            this.combo_barCode.TabIndex = 0;
            // 
            // btn_saveFingerPReader
            // 
            this.btn_saveFingerPReader.Location = new System.Drawing.Point(86, 144);
            this.btn_saveFingerPReader.Name = "btn_saveFingerPReader";
            this.btn_saveFingerPReader.Size = new System.Drawing.Size(75, 23);
            this.btn_saveFingerPReader.TabIndex = 5;
            this.btn_saveFingerPReader.Text = "Guardar";
            this.btn_saveFingerPReader.UseVisualStyleBackColor = true;
            this.btn_saveFingerPReader.Click += new System.EventHandler(this.btn_saveFingerPReader_Click);
            // 
            // tab_barCode
            // 
            this.tab_barCode.Controls.Add(this.txt_Birthdate);
            this.tab_barCode.Controls.Add(this.txt_RH);
            this.tab_barCode.Controls.Add(this.txt_Gender);
            this.tab_barCode.Controls.Add(this.txt_Identification);
            this.tab_barCode.Controls.Add(this.txt_LastName1);
            this.tab_barCode.Controls.Add(this.txt_Name2);
            this.tab_barCode.Controls.Add(this.txt_LastName2);
            this.tab_barCode.Controls.Add(this.txt_Name1);
            this.tab_barCode.Controls.Add(this.lbl_Birthdate);
            this.tab_barCode.Controls.Add(this.lbl_RH);
            this.tab_barCode.Controls.Add(this.lbl_Gender);
            this.tab_barCode.Controls.Add(this.lbl_Identification);
            this.tab_barCode.Controls.Add(this.lbl_LastName1);
            this.tab_barCode.Controls.Add(this.btn_CodeBarCapture);
            this.tab_barCode.Controls.Add(this.label3);
            this.tab_barCode.Controls.Add(this.lbl_Name2);
            this.tab_barCode.Controls.Add(this.lbl_Name1);
            this.tab_barCode.Location = new System.Drawing.Point(4, 22);
            this.tab_barCode.Name = "tab_barCode";
            this.tab_barCode.Size = new System.Drawing.Size(730, 540);
            this.tab_barCode.TabIndex = 3;
            this.tab_barCode.Text = "Código de Barras";
            this.tab_barCode.UseVisualStyleBackColor = true;
            // 
            // txt_Name1
            // 
            this.txt_Name1.Location = new System.Drawing.Point(88, 111);
            this.txt_Name1.Name = "txt_Name1";
            this.txt_Name1.Size = new System.Drawing.Size(225, 20);
            this.txt_Name1.TabIndex = 0;
            // 
            // txt_LastName2
            // 
            this.txt_LastName2.Location = new System.Drawing.Point(401, 161);
            this.txt_LastName2.Name = "txt_LastName2";
            this.txt_LastName2.Size = new System.Drawing.Size(225, 20);
            this.txt_LastName2.TabIndex = 2;
            // 
            // txt_Name2
            // 
            this.txt_Name2.Location = new System.Drawing.Point(401, 111);
            this.txt_Name2.Name = "txt_Name2";
            this.txt_Name2.Size = new System.Drawing.Size(225, 20);
            this.txt_Name2.TabIndex = 3;
            // 
            // lbl_Name1
            // 
            this.lbl_Name1.AutoSize = true;
            this.lbl_Name1.Location = new System.Drawing.Point(88, 92);
            this.lbl_Name1.Name = "lbl_Name1";
            this.lbl_Name1.Size = new System.Drawing.Size(74, 13);
            this.lbl_Name1.TabIndex = 4;
            this.lbl_Name1.Text = "Primer nombre";
            // 
            // lbl_Name2
            // 
            this.lbl_Name2.AutoSize = true;
            this.lbl_Name2.Location = new System.Drawing.Point(398, 92);
            this.lbl_Name2.Name = "lbl_Name2";
            this.lbl_Name2.Size = new System.Drawing.Size(88, 13);
            this.lbl_Name2.TabIndex = 5;
            this.lbl_Name2.Text = "Segundo nombre";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(398, 145);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(89, 13);
            this.label3.TabIndex = 6;
            this.label3.Text = "Segundo apellido";
            // 
            // btn_CodeBarCapture
            // 
            this.btn_CodeBarCapture.Location = new System.Drawing.Point(509, 388);
            this.btn_CodeBarCapture.Name = "btn_CodeBarCapture";
            this.btn_CodeBarCapture.Size = new System.Drawing.Size(117, 38);
            this.btn_CodeBarCapture.TabIndex = 7;
            this.btn_CodeBarCapture.Text = "Capturar datos";
            this.btn_CodeBarCapture.UseVisualStyleBackColor = true;
            this.btn_CodeBarCapture.Click += new System.EventHandler(this.btn_CodeBarCapture_Click);
            // 
            // lbl_LastName1
            // 
            this.lbl_LastName1.AutoSize = true;
            this.lbl_LastName1.Location = new System.Drawing.Point(88, 145);
            this.lbl_LastName1.Name = "lbl_LastName1";
            this.lbl_LastName1.Size = new System.Drawing.Size(75, 13);
            this.lbl_LastName1.TabIndex = 8;
            this.lbl_LastName1.Text = "Primer apellido";
            // 
            // txt_LastName1
            // 
            this.txt_LastName1.Location = new System.Drawing.Point(88, 161);
            this.txt_LastName1.Name = "txt_LastName1";
            this.txt_LastName1.Size = new System.Drawing.Size(225, 20);
            this.txt_LastName1.TabIndex = 9;
            // 
            // lbl_Identification
            // 
            this.lbl_Identification.AutoSize = true;
            this.lbl_Identification.Location = new System.Drawing.Point(88, 195);
            this.lbl_Identification.Name = "lbl_Identification";
            this.lbl_Identification.Size = new System.Drawing.Size(62, 13);
            this.lbl_Identification.TabIndex = 10;
            this.lbl_Identification.Text = "Documento";
            // 
            // txt_Identification
            // 
            this.txt_Identification.Location = new System.Drawing.Point(88, 211);
            this.txt_Identification.Name = "txt_Identification";
            this.txt_Identification.Size = new System.Drawing.Size(225, 20);
            this.txt_Identification.TabIndex = 11;
            // 
            // lbl_Gender
            // 
            this.lbl_Gender.AutoSize = true;
            this.lbl_Gender.Location = new System.Drawing.Point(88, 244);
            this.lbl_Gender.Name = "lbl_Gender";
            this.lbl_Gender.Size = new System.Drawing.Size(31, 13);
            this.lbl_Gender.TabIndex = 12;
            this.lbl_Gender.Text = "Sexo";
            // 
            // txt_Gender
            // 
            this.txt_Gender.Location = new System.Drawing.Point(88, 260);
            this.txt_Gender.Name = "txt_Gender";
            this.txt_Gender.Size = new System.Drawing.Size(225, 20);
            this.txt_Gender.TabIndex = 13;
            // 
            // lbl_RH
            // 
            this.lbl_RH.AutoSize = true;
            this.lbl_RH.Location = new System.Drawing.Point(401, 244);
            this.lbl_RH.Name = "lbl_RH";
            this.lbl_RH.Size = new System.Drawing.Size(23, 13);
            this.lbl_RH.TabIndex = 14;
            this.lbl_RH.Text = "RH";
            // 
            // txt_RH
            // 
            this.txt_RH.Location = new System.Drawing.Point(401, 260);
            this.txt_RH.Name = "txt_RH";
            this.txt_RH.Size = new System.Drawing.Size(225, 20);
            this.txt_RH.TabIndex = 15;
            // 
            // lbl_Birthdate
            // 
            this.lbl_Birthdate.AutoSize = true;
            this.lbl_Birthdate.Location = new System.Drawing.Point(401, 195);
            this.lbl_Birthdate.Name = "lbl_Birthdate";
            this.lbl_Birthdate.Size = new System.Drawing.Size(106, 13);
            this.lbl_Birthdate.TabIndex = 16;
            this.lbl_Birthdate.Text = "Fecha de nacimiento";
            // 
            // txt_Birthdate
            // 
            this.txt_Birthdate.Location = new System.Drawing.Point(401, 211);
            this.txt_Birthdate.Name = "txt_Birthdate";
            this.txt_Birthdate.Size = new System.Drawing.Size(225, 20);
            this.txt_Birthdate.TabIndex = 17;
            // 
            // tab_sign
            // 
            this.tab_sign.Controls.Add(this.btn_captureSign);
            this.tab_sign.Controls.Add(this.groupBox4);
            this.tab_sign.Location = new System.Drawing.Point(4, 22);
            this.tab_sign.Name = "tab_sign";
            this.tab_sign.Padding = new System.Windows.Forms.Padding(3);
            this.tab_sign.Size = new System.Drawing.Size(730, 540);
            this.tab_sign.TabIndex = 2;
            this.tab_sign.Text = "Firma";
            this.tab_sign.UseVisualStyleBackColor = true;
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.ptb_sign);
            this.groupBox4.Location = new System.Drawing.Point(88, 21);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(535, 381);
            this.groupBox4.TabIndex = 1;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Firma";
            // 
            // ptb_sign
            // 
            this.ptb_sign.Location = new System.Drawing.Point(34, 38);
            this.ptb_sign.Name = "ptb_sign";
            this.ptb_sign.Size = new System.Drawing.Size(464, 310);
            this.ptb_sign.TabIndex = 0;
            this.ptb_sign.TabStop = false;
            // 
            // btn_captureSign
            // 
            this.btn_captureSign.Location = new System.Drawing.Point(324, 430);
            this.btn_captureSign.Name = "btn_captureSign";
            this.btn_captureSign.Size = new System.Drawing.Size(75, 23);
            this.btn_captureSign.TabIndex = 2;
            this.btn_captureSign.Text = "Capturar";
            this.btn_captureSign.UseVisualStyleBackColor = true;
            this.btn_captureSign.Click += new System.EventHandler(this.btn_captureSign_Click);
            // 
            // tab_facial
            // 
            this.tab_facial.Controls.Add(this.btn_takeImage);
            this.tab_facial.Controls.Add(this.groupBox3);
            this.tab_facial.Controls.Add(this.groupBox2);
            this.tab_facial.Location = new System.Drawing.Point(4, 22);
            this.tab_facial.Name = "tab_facial";
            this.tab_facial.Padding = new System.Windows.Forms.Padding(3);
            this.tab_facial.Size = new System.Drawing.Size(730, 540);
            this.tab_facial.TabIndex = 1;
            this.tab_facial.Text = "Facial";
            this.tab_facial.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.videoCamIdentify);
            this.groupBox2.Location = new System.Drawing.Point(46, 18);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(298, 377);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Identificar";
            // 
            // videoCamIdentify
            // 
            this.videoCamIdentify.Location = new System.Drawing.Point(22, 32);
            this.videoCamIdentify.Name = "videoCamIdentify";
            this.videoCamIdentify.Size = new System.Drawing.Size(254, 252);
            this.videoCamIdentify.TabIndex = 0;
            this.videoCamIdentify.Text = "videoSourcePlayer1";
            this.videoCamIdentify.VideoSource = null;
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.ptb_IdentifyImage);
            this.groupBox3.Location = new System.Drawing.Point(383, 18);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(298, 377);
            this.groupBox3.TabIndex = 0;
            this.groupBox3.TabStop = false;
            // 
            // ptb_IdentifyImage
            // 
            this.ptb_IdentifyImage.Location = new System.Drawing.Point(24, 32);
            this.ptb_IdentifyImage.Name = "ptb_IdentifyImage";
            this.ptb_IdentifyImage.Size = new System.Drawing.Size(250, 252);
            this.ptb_IdentifyImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.ptb_IdentifyImage.TabIndex = 0;
            this.ptb_IdentifyImage.TabStop = false;
            // 
            // btn_takeImage
            // 
            this.btn_takeImage.Location = new System.Drawing.Point(263, 422);
            this.btn_takeImage.Name = "btn_takeImage";
            this.btn_takeImage.Size = new System.Drawing.Size(193, 41);
            this.btn_takeImage.TabIndex = 1;
            this.btn_takeImage.Text = "Capturar";
            this.btn_takeImage.UseVisualStyleBackColor = true;
            this.btn_takeImage.Click += new System.EventHandler(this.btn_takeImage_Click);
            // 
            // tab_enroll
            // 
            this.tab_enroll.Controls.Add(this.gpb_secondFinger);
            this.tab_enroll.Controls.Add(this.gpb_firstFinger);
            this.tab_enroll.Controls.Add(this.groupBox1);
            this.tab_enroll.Controls.Add(this.listView1);
            this.tab_enroll.Location = new System.Drawing.Point(4, 22);
            this.tab_enroll.Name = "tab_enroll";
            this.tab_enroll.Padding = new System.Windows.Forms.Padding(3);
            this.tab_enroll.Size = new System.Drawing.Size(730, 540);
            this.tab_enroll.TabIndex = 0;
            this.tab_enroll.Text = "Enrolar";
            this.tab_enroll.UseVisualStyleBackColor = true;
            // 
            // listView1
            // 
            this.listView1.Location = new System.Drawing.Point(390, 23);
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(314, 467);
            this.listView1.TabIndex = 1;
            this.listView1.UseCompatibleStateImageBehavior = false;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.btn_enroll);
            this.groupBox1.Controls.Add(this.combo_FingerList);
            this.groupBox1.Controls.Add(this.ptb_FingerPrint);
            this.groupBox1.Location = new System.Drawing.Point(9, 39);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(352, 429);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            // 
            // ptb_FingerPrint
            // 
            this.ptb_FingerPrint.Image = ((System.Drawing.Image)(resources.GetObject("ptb_FingerPrint.Image")));
            this.ptb_FingerPrint.Location = new System.Drawing.Point(79, 65);
            this.ptb_FingerPrint.Name = "ptb_FingerPrint";
            this.ptb_FingerPrint.Size = new System.Drawing.Size(192, 259);
            this.ptb_FingerPrint.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.ptb_FingerPrint.TabIndex = 0;
            this.ptb_FingerPrint.TabStop = false;
            // 
            // combo_FingerList
            // 
            this.combo_FingerList.FormattingEnabled = true;
            this.combo_FingerList.Items.AddRange(new object[] {
            "Dedo pulgar derecho",
            "Dedo índice derecho",
            "Dedo medio derecho",
            "Dedo anular derecho",
            "Dedo meñique derecho",
            "Dedo pulgar izquierdo",
            "Dedo índice izquierdo",
            "Dedo medio izquierdo",
            "Dedo anular izquierdo ",
            "Dedo meñique izquierdo"});
            this.combo_FingerList.Location = new System.Drawing.Point(18, 354);
            this.combo_FingerList.Name = "combo_FingerList";
            this.combo_FingerList.Size = new System.Drawing.Size(205, 21);
            this.combo_FingerList.TabIndex = 1;
            // 
            // btn_enroll
            // 
            this.btn_enroll.Location = new System.Drawing.Point(229, 351);
            this.btn_enroll.Name = "btn_enroll";
            this.btn_enroll.Size = new System.Drawing.Size(104, 25);
            this.btn_enroll.TabIndex = 2;
            this.btn_enroll.Text = "Capturar";
            this.btn_enroll.UseVisualStyleBackColor = true;
            this.btn_enroll.Click += new System.EventHandler(this.btn_enroll_Click);
            // 
            // gpb_firstFinger
            // 
            this.gpb_firstFinger.Controls.Add(this.lbl_firstFinger);
            this.gpb_firstFinger.Controls.Add(this.ptb_firstFinger);
            this.gpb_firstFinger.Controls.Add(this.chb_firstFinger);
            this.gpb_firstFinger.Location = new System.Drawing.Point(424, 54);
            this.gpb_firstFinger.Name = "gpb_firstFinger";
            this.gpb_firstFinger.Size = new System.Drawing.Size(249, 169);
            this.gpb_firstFinger.TabIndex = 2;
            this.gpb_firstFinger.TabStop = false;
            this.gpb_firstFinger.Text = "Primera huella";
            // 
            // chb_firstFinger
            // 
            this.chb_firstFinger.AutoSize = true;
            this.chb_firstFinger.Location = new System.Drawing.Point(24, 33);
            this.chb_firstFinger.Name = "chb_firstFinger";
            this.chb_firstFinger.Size = new System.Drawing.Size(15, 14);
            this.chb_firstFinger.TabIndex = 0;
            this.chb_firstFinger.UseVisualStyleBackColor = true;
            this.chb_firstFinger.CheckedChanged += new System.EventHandler(this.chb_firstFinger_CheckedChanged);
            // 
            // ptb_firstFinger
            // 
            this.ptb_firstFinger.Location = new System.Drawing.Point(41, 73);
            this.ptb_firstFinger.Name = "ptb_firstFinger";
            this.ptb_firstFinger.Size = new System.Drawing.Size(51, 73);
            this.ptb_firstFinger.TabIndex = 1;
            this.ptb_firstFinger.TabStop = false;
            // 
            // lbl_firstFinger
            // 
            this.lbl_firstFinger.AutoSize = true;
            this.lbl_firstFinger.Location = new System.Drawing.Point(127, 100);
            this.lbl_firstFinger.Name = "lbl_firstFinger";
            this.lbl_firstFinger.Size = new System.Drawing.Size(0, 13);
            this.lbl_firstFinger.TabIndex = 2;
            // 
            // gpb_secondFinger
            // 
            this.gpb_secondFinger.Controls.Add(this.lbl_secondFinger);
            this.gpb_secondFinger.Controls.Add(this.ptb_secondFinger);
            this.gpb_secondFinger.Controls.Add(this.chb_secondFinger);
            this.gpb_secondFinger.Location = new System.Drawing.Point(424, 278);
            this.gpb_secondFinger.Name = "gpb_secondFinger";
            this.gpb_secondFinger.Size = new System.Drawing.Size(249, 169);
            this.gpb_secondFinger.TabIndex = 3;
            this.gpb_secondFinger.TabStop = false;
            this.gpb_secondFinger.Text = "Segunda huella";
            // 
            // chb_secondFinger
            // 
            this.chb_secondFinger.AutoSize = true;
            this.chb_secondFinger.Location = new System.Drawing.Point(24, 33);
            this.chb_secondFinger.Name = "chb_secondFinger";
            this.chb_secondFinger.Size = new System.Drawing.Size(15, 14);
            this.chb_secondFinger.TabIndex = 1;
            this.chb_secondFinger.UseVisualStyleBackColor = true;
            this.chb_secondFinger.CheckedChanged += new System.EventHandler(this.chb_secondFinger_CheckedChanged);
            // 
            // ptb_secondFinger
            // 
            this.ptb_secondFinger.Location = new System.Drawing.Point(41, 72);
            this.ptb_secondFinger.Name = "ptb_secondFinger";
            this.ptb_secondFinger.Size = new System.Drawing.Size(51, 73);
            this.ptb_secondFinger.TabIndex = 2;
            this.ptb_secondFinger.TabStop = false;
            // 
            // lbl_secondFinger
            // 
            this.lbl_secondFinger.AutoSize = true;
            this.lbl_secondFinger.Location = new System.Drawing.Point(127, 99);
            this.lbl_secondFinger.Name = "lbl_secondFinger";
            this.lbl_secondFinger.Size = new System.Drawing.Size(0, 13);
            this.lbl_secondFinger.TabIndex = 3;
            // 
            // tab_Control
            // 
            this.tab_Control.Controls.Add(this.tab_enroll);
            this.tab_Control.Controls.Add(this.tab_facial);
            this.tab_Control.Controls.Add(this.tab_sign);
            this.tab_Control.Controls.Add(this.tab_barCode);
            this.tab_Control.Controls.Add(this.tab_config);
            this.tab_Control.Controls.Add(this.tab_about);
            this.tab_Control.Location = new System.Drawing.Point(-1, -1);
            this.tab_Control.Name = "tab_Control";
            this.tab_Control.SelectedIndex = 0;
            this.tab_Control.Size = new System.Drawing.Size(738, 566);
            this.tab_Control.TabIndex = 4;
            this.tab_Control.Selected += new System.Windows.Forms.TabControlEventHandler(this.tab_enroll_Selected);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(743, 568);
            this.Controls.Add(this.btn_cancel);
            this.Controls.Add(this.btn_finish);
            this.Controls.Add(this.tab_Control);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Biometrize";
            this.tab_about.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ptb_about)).EndInit();
            this.gpb_about.ResumeLayout(false);
            this.gpb_about.PerformLayout();
            this.tab_config.ResumeLayout(false);
            this.groupBox5.ResumeLayout(false);
            this.groupBox6.ResumeLayout(false);
            this.groupBox7.ResumeLayout(false);
            this.tab_barCode.ResumeLayout(false);
            this.tab_barCode.PerformLayout();
            this.tab_sign.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ptb_sign)).EndInit();
            this.tab_facial.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ptb_IdentifyImage)).EndInit();
            this.tab_enroll.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_FingerPrint)).EndInit();
            this.gpb_firstFinger.ResumeLayout(false);
            this.gpb_firstFinger.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_firstFinger)).EndInit();
            this.gpb_secondFinger.ResumeLayout(false);
            this.gpb_secondFinger.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ptb_secondFinger)).EndInit();
            this.tab_Control.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

    }
}
