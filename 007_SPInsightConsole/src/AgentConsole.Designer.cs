namespace SPInsightConsole
{
    partial class AgentConsole
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private const uint SERVICE_NO_CHANGE = uint.MaxValue; //this is to signify that the value/ thing is not being changed
        [System.Runtime.InteropServices.DllImport("advapi32.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        private static extern bool ChangeServiceConfig(
        System.Runtime.InteropServices.SafeHandle hService,
        uint serviceType,
        uint startType,
        uint errorControl,
        string binaryPath,
        string loadOrderGroup,
        System.IntPtr pTagId,
        string dependencies,
        string servicePassword,
        string displayName,
        string password);



        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AgentConsole));
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea1 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend1 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series1 = new System.Windows.Forms.DataVisualization.Charting.Series();
            System.Windows.Forms.DataVisualization.Charting.ChartArea chartArea2 = new System.Windows.Forms.DataVisualization.Charting.ChartArea();
            System.Windows.Forms.DataVisualization.Charting.Legend legend2 = new System.Windows.Forms.DataVisualization.Charting.Legend();
            System.Windows.Forms.DataVisualization.Charting.Series series2 = new System.Windows.Forms.DataVisualization.Charting.Series();
            this.MainPanel = new System.Windows.Forms.Panel();
            this.IconContentPanel = new System.Windows.Forms.Panel();
            this.TopPanel = new System.Windows.Forms.Panel();
            this.contentLabel = new System.Windows.Forms.Label();
            this.IconPanel = new System.Windows.Forms.Panel();
            this.HelpBtn = new System.Windows.Forms.Button();
            this.AboutBtn = new System.Windows.Forms.Button();
            this.MainPanelForChart = new System.Windows.Forms.Panel();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.lineChart = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.memoryChart = new System.Windows.Forms.DataVisualization.Charting.Chart();
            this.ConfigDetailpanel = new System.Windows.Forms.Panel();
            this.ConfigurationSettingPane = new System.Windows.Forms.Panel();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.serverNameTextBox = new System.Windows.Forms.TextBox();
            this.serverLabel = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.portNumberTextBox = new System.Windows.Forms.TextBox();
            this.ApplicationData = new System.Windows.Forms.Label();
            this.ConnectionStatusLabel = new System.Windows.Forms.Label();
            this.NoteLabel = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label3 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.jobCount = new System.Windows.Forms.Label();
            this.jobRunningLabel = new System.Windows.Forms.Label();
            this.confirmPasswordTextBox = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.passwordTextBox = new System.Windows.Forms.TextBox();
            this.userNameTextBox = new System.Windows.Forms.TextBox();
            this.userLabel = new System.Windows.Forms.Label();
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.loadingImage = new System.Windows.Forms.PictureBox();
            this.stopButton = new System.Windows.Forms.Button();
            this.startButton = new System.Windows.Forms.Button();
            this.memoryTextPanel = new System.Windows.Forms.Panel();
            this.memoryTextbox = new System.Windows.Forms.TextBox();
            this.MemoryLabel = new System.Windows.Forms.Label();
            this.cpuUsagetext = new System.Windows.Forms.TextBox();
            this.cpuUsageLabel = new System.Windows.Forms.Label();
            this.refreshTimer = new System.Windows.Forms.Timer(this.components);
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.statusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.MainPanel.SuspendLayout();
            this.IconContentPanel.SuspendLayout();
            this.TopPanel.SuspendLayout();
            this.IconPanel.SuspendLayout();
            this.MainPanelForChart.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer)).BeginInit();
            this.splitContainer.Panel1.SuspendLayout();
            this.splitContainer.Panel2.SuspendLayout();
            this.splitContainer.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.lineChart)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.memoryChart)).BeginInit();
            this.ConfigDetailpanel.SuspendLayout();
            this.ConfigurationSettingPane.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.loadingImage)).BeginInit();
            this.memoryTextPanel.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.IconContentPanel);
            this.MainPanel.Controls.Add(this.MainPanelForChart);
            this.MainPanel.Controls.Add(this.ConfigDetailpanel);
            this.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.MainPanel.Location = new System.Drawing.Point(0, 0);
            this.MainPanel.Name = "MainPanel";
            this.MainPanel.Size = new System.Drawing.Size(1194, 616);
            this.MainPanel.TabIndex = 0;
            // 
            // IconContentPanel
            // 
            this.IconContentPanel.Controls.Add(this.TopPanel);
            this.IconContentPanel.Controls.Add(this.IconPanel);
            this.IconContentPanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.IconContentPanel.Location = new System.Drawing.Point(0, 0);
            this.IconContentPanel.Name = "IconContentPanel";
            this.IconContentPanel.Size = new System.Drawing.Size(1194, 53);
            this.IconContentPanel.TabIndex = 64;
            // 
            // TopPanel
            // 
            this.TopPanel.BackColor = System.Drawing.SystemColors.Control;
            this.TopPanel.Controls.Add(this.contentLabel);
            this.TopPanel.Dock = System.Windows.Forms.DockStyle.Left;
            this.TopPanel.Location = new System.Drawing.Point(0, 0);
            this.TopPanel.Name = "TopPanel";
            this.TopPanel.Size = new System.Drawing.Size(981, 53);
            this.TopPanel.TabIndex = 0;
            // 
            // contentLabel
            // 
            this.contentLabel.BackColor = System.Drawing.SystemColors.Control;
            this.contentLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.contentLabel.Location = new System.Drawing.Point(0, 0);
            this.contentLabel.Margin = new System.Windows.Forms.Padding(3);
            this.contentLabel.Name = "contentLabel";
            this.contentLabel.Padding = new System.Windows.Forms.Padding(5, 10, 0, 0);
            this.contentLabel.Size = new System.Drawing.Size(981, 53);
            this.contentLabel.TabIndex = 21;
            this.contentLabel.Text = resources.GetString("contentLabel.Text");
            // 
            // IconPanel
            // 
            this.IconPanel.BackColor = System.Drawing.SystemColors.Control;
            this.IconPanel.Controls.Add(this.HelpBtn);
            this.IconPanel.Controls.Add(this.AboutBtn);
            this.IconPanel.Dock = System.Windows.Forms.DockStyle.Right;
            this.IconPanel.Location = new System.Drawing.Point(1081, 0);
            this.IconPanel.Name = "IconPanel";
            this.IconPanel.Size = new System.Drawing.Size(113, 53);
            this.IconPanel.TabIndex = 64;
            // 
            // HelpBtn
            // 
            this.HelpBtn.Dock = System.Windows.Forms.DockStyle.Right;
            this.HelpBtn.FlatAppearance.BorderSize = 0;
            this.HelpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.HelpBtn.Image = global::SPInsightConsole.Properties.Resources.help;
            this.HelpBtn.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.HelpBtn.Location = new System.Drawing.Point(11, 0);
            this.HelpBtn.Name = "HelpBtn";
            this.HelpBtn.Size = new System.Drawing.Size(51, 53);
            this.HelpBtn.TabIndex = 63;
            this.HelpBtn.Text = "Help";
            this.HelpBtn.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.HelpBtn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.HelpBtn.UseVisualStyleBackColor = true;
            this.HelpBtn.Click += new System.EventHandler(this.HelpBtn_Click);
            // 
            // AboutBtn
            // 
            this.AboutBtn.Dock = System.Windows.Forms.DockStyle.Right;
            this.AboutBtn.FlatAppearance.BorderSize = 0;
            this.AboutBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.AboutBtn.Image = global::SPInsightConsole.Properties.Resources.about;
            this.AboutBtn.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.AboutBtn.Location = new System.Drawing.Point(62, 0);
            this.AboutBtn.Name = "AboutBtn";
            this.AboutBtn.Size = new System.Drawing.Size(51, 53);
            this.AboutBtn.TabIndex = 18;
            this.AboutBtn.Text = "About";
            this.AboutBtn.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.AboutBtn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.AboutBtn.UseVisualStyleBackColor = true;
            this.AboutBtn.Click += new System.EventHandler(this.AboutBtn_Click);
            // 
            // MainPanelForChart
            // 
            this.MainPanelForChart.Controls.Add(this.splitContainer);
            this.MainPanelForChart.Location = new System.Drawing.Point(526, 59);
            this.MainPanelForChart.Name = "MainPanelForChart";
            this.MainPanelForChart.Padding = new System.Windows.Forms.Padding(10);
            this.MainPanelForChart.Size = new System.Drawing.Size(650, 500);
            this.MainPanelForChart.TabIndex = 26;
            // 
            // splitContainer
            // 
            this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer.Location = new System.Drawing.Point(10, 10);
            this.splitContainer.Margin = new System.Windows.Forms.Padding(5);
            this.splitContainer.Name = "splitContainer";
            this.splitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer.Panel1
            // 
            this.splitContainer.Panel1.Controls.Add(this.lineChart);
            this.splitContainer.Panel1.Margin = new System.Windows.Forms.Padding(5);
            // 
            // splitContainer.Panel2
            // 
            this.splitContainer.Panel2.Controls.Add(this.memoryChart);
            this.splitContainer.Panel2.Margin = new System.Windows.Forms.Padding(3);
            this.splitContainer.Panel2.Padding = new System.Windows.Forms.Padding(5);
            this.splitContainer.Size = new System.Drawing.Size(630, 480);
            this.splitContainer.SplitterDistance = 228;
            this.splitContainer.TabIndex = 0;
            // 
            // lineChart
            // 
            this.lineChart.BackColor = System.Drawing.Color.Transparent;
            chartArea1.Name = "ChartArea1";
            this.lineChart.ChartAreas.Add(chartArea1);
            this.lineChart.Dock = System.Windows.Forms.DockStyle.Fill;
            legend1.Enabled = false;
            legend1.Name = "Legend1";
            this.lineChart.Legends.Add(legend1);
            this.lineChart.Location = new System.Drawing.Point(0, 0);
            this.lineChart.Name = "lineChart";
            this.lineChart.Padding = new System.Windows.Forms.Padding(5);
            this.lineChart.RightToLeft = System.Windows.Forms.RightToLeft.No;
            series1.ChartArea = "ChartArea1";
            series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline;
            series1.Legend = "Legend1";
            series1.Name = "Series1";
            this.lineChart.Series.Add(series1);
            this.lineChart.Size = new System.Drawing.Size(630, 228);
            this.lineChart.TabIndex = 24;
            this.lineChart.Text = "chart1";

            // 
            // memoryChart
            // 
            this.memoryChart.BackColor = System.Drawing.Color.Transparent;
            chartArea2.Name = "ChartArea1";
            this.memoryChart.ChartAreas.Add(chartArea2);
            this.memoryChart.Dock = System.Windows.Forms.DockStyle.Fill;
            legend2.Enabled = false;
            legend2.Name = "Legend1";
            this.memoryChart.Legends.Add(legend2);
            this.memoryChart.Location = new System.Drawing.Point(5, 5);
            this.memoryChart.Name = "memoryChart";
            this.memoryChart.Padding = new System.Windows.Forms.Padding(5);
            series2.ChartArea = "ChartArea1";
            series2.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline;
            series2.Legend = "Legend1";
            series2.Name = "Series1";
            this.memoryChart.Series.Add(series2);
            this.memoryChart.Size = new System.Drawing.Size(620, 238);
            this.memoryChart.TabIndex = 25;
            this.memoryChart.Text = "chart1";
            // 
            // ConfigDetailpanel
            // 
            this.ConfigDetailpanel.Controls.Add(this.ConfigurationSettingPane);
            this.ConfigDetailpanel.Controls.Add(this.memoryTextPanel);
            this.ConfigDetailpanel.Location = new System.Drawing.Point(0, 59);
            this.ConfigDetailpanel.Name = "ConfigDetailpanel";
            this.ConfigDetailpanel.Size = new System.Drawing.Size(520, 609);
            this.ConfigDetailpanel.TabIndex = 27;
            // 
            // ConfigurationSettingPane
            // 
            this.ConfigurationSettingPane.Controls.Add(this.groupBox2);
            this.ConfigurationSettingPane.Controls.Add(this.ConnectionStatusLabel);
            this.ConfigurationSettingPane.Controls.Add(this.NoteLabel);
            this.ConfigurationSettingPane.Controls.Add(this.groupBox1);
            this.ConfigurationSettingPane.Controls.Add(this.pictureBox);
            this.ConfigurationSettingPane.Controls.Add(this.loadingImage);
            this.ConfigurationSettingPane.Controls.Add(this.stopButton);
            this.ConfigurationSettingPane.Controls.Add(this.startButton);
            this.ConfigurationSettingPane.Dock = System.Windows.Forms.DockStyle.Top;
            this.ConfigurationSettingPane.Location = new System.Drawing.Point(0, 0);
            this.ConfigurationSettingPane.Name = "ConfigurationSettingPane";
            this.ConfigurationSettingPane.Size = new System.Drawing.Size(520, 418);
            this.ConfigurationSettingPane.TabIndex = 43;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.serverNameTextBox);
            this.groupBox2.Controls.Add(this.serverLabel);
            this.groupBox2.Controls.Add(this.label5);
            this.groupBox2.Controls.Add(this.portNumberTextBox);
            this.groupBox2.Controls.Add(this.ApplicationData);
            this.groupBox2.Location = new System.Drawing.Point(19, 3);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(412, 140);
            this.groupBox2.TabIndex = 63;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Server Details";
            // 
            // serverNameTextBox
            // 
            this.serverNameTextBox.Location = new System.Drawing.Point(140, 36);
            this.serverNameTextBox.Name = "serverNameTextBox";
            this.serverNameTextBox.ReadOnly = true;
            this.serverNameTextBox.Size = new System.Drawing.Size(250, 20);
            this.serverNameTextBox.TabIndex = 66;
            this.serverNameTextBox.Visible = false;
            // 
            // serverLabel
            // 
            this.serverLabel.AutoSize = true;
            this.serverLabel.Location = new System.Drawing.Point(4, 36);
            this.serverLabel.Name = "serverLabel";
            this.serverLabel.Size = new System.Drawing.Size(72, 13);
            this.serverLabel.TabIndex = 65;
            this.serverLabel.Text = "Server Name:";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(149, 91);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(110, 13);
            this.label5.TabIndex = 64;
            this.label5.Text = "Example:80,443,8733";
            // 
            // portNumberTextBox
            // 
            this.portNumberTextBox.Location = new System.Drawing.Point(140, 68);
            this.portNumberTextBox.Name = "portNumberTextBox";
            this.portNumberTextBox.Size = new System.Drawing.Size(250, 20);
            this.portNumberTextBox.TabIndex = 63;
            this.portNumberTextBox.Visible = false;
            this.portNumberTextBox.TextChanged += new System.EventHandler(this.portNumberTextBox_TextChanged);
            this.portNumberTextBox.Leave += new System.EventHandler(this.portNumberTextBox_Leave);
            // 
            // ApplicationData
            // 
            this.ApplicationData.AutoSize = true;
            this.ApplicationData.Location = new System.Drawing.Point(4, 75);
            this.ApplicationData.Name = "ApplicationData";
            this.ApplicationData.Size = new System.Drawing.Size(69, 13);
            this.ApplicationData.TabIndex = 62;
            this.ApplicationData.Text = "Port Number:";
            // 
            // ConnectionStatusLabel
            // 
            this.ConnectionStatusLabel.AutoSize = true;
            this.ConnectionStatusLabel.Location = new System.Drawing.Point(436, 243);
            this.ConnectionStatusLabel.Name = "ConnectionStatusLabel";
            this.ConnectionStatusLabel.Size = new System.Drawing.Size(79, 13);
            this.ConnectionStatusLabel.TabIndex = 62;
            this.ConnectionStatusLabel.Text = "Not Connected";
            // 
            // NoteLabel
            // 
            this.NoteLabel.AutoSize = true;
            this.NoteLabel.Location = new System.Drawing.Point(16, 317);
            this.NoteLabel.Name = "NoteLabel";
            this.NoteLabel.Size = new System.Drawing.Size(288, 13);
            this.NoteLabel.TabIndex = 56;
            this.NoteLabel.Text = "* Note: Must be Farm Administrator or Account Administrator";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.jobCount);
            this.groupBox1.Controls.Add(this.jobRunningLabel);
            this.groupBox1.Controls.Add(this.confirmPasswordTextBox);
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.passwordTextBox);
            this.groupBox1.Controls.Add(this.userNameTextBox);
            this.groupBox1.Controls.Add(this.userLabel);
            this.groupBox1.Location = new System.Drawing.Point(19, 149);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(412, 165);
            this.groupBox1.TabIndex = 55;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Account context to run the service*";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(142, 42);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(248, 13);
            this.label3.TabIndex = 30;
            this.label3.Text = "(johndoe@contoso.com,contoso\\johndoe,johndoe)";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(163, 124);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(67, 13);
            this.label1.TabIndex = 29;
            this.label1.Text = "Job Running";
            this.label1.Visible = false;
            // 
            // jobCount
            // 
            this.jobCount.AutoSize = true;
            this.jobCount.Location = new System.Drawing.Point(144, 124);
            this.jobCount.Name = "jobCount";
            this.jobCount.Size = new System.Drawing.Size(13, 13);
            this.jobCount.TabIndex = 28;
            this.jobCount.Text = "0";
            this.jobCount.Visible = false;
            // 
            // jobRunningLabel
            // 
            this.jobRunningLabel.AutoSize = true;
            this.jobRunningLabel.Location = new System.Drawing.Point(5, 124);
            this.jobRunningLabel.Name = "jobRunningLabel";
            this.jobRunningLabel.Size = new System.Drawing.Size(75, 13);
            this.jobRunningLabel.TabIndex = 27;
            this.jobRunningLabel.Text = "Jobs Running ";
            this.jobRunningLabel.Visible = false;
            // 
            // confirmPasswordTextBox
            // 
            this.confirmPasswordTextBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.confirmPasswordTextBox.Location = new System.Drawing.Point(140, 94);
            this.confirmPasswordTextBox.Name = "confirmPasswordTextBox";
            this.confirmPasswordTextBox.PasswordChar = '*';
            this.confirmPasswordTextBox.Size = new System.Drawing.Size(250, 21);
            this.confirmPasswordTextBox.TabIndex = 26;
            this.confirmPasswordTextBox.Text = "storedCredentials";
            this.confirmPasswordTextBox.Visible = false;
            this.confirmPasswordTextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.confirmPasswordTextBox_KeyPress);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(4, 102);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(94, 13);
            this.label2.TabIndex = 25;
            this.label2.Text = "Confirm Password:";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(5, 71);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(56, 13);
            this.label4.TabIndex = 23;
            this.label4.Text = "Password:";
            // 
            // passwordTextBox
            // 
            this.passwordTextBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.passwordTextBox.Location = new System.Drawing.Point(140, 66);
            this.passwordTextBox.Name = "passwordTextBox";
            this.passwordTextBox.PasswordChar = '*';
            this.passwordTextBox.Size = new System.Drawing.Size(250, 21);
            this.passwordTextBox.TabIndex = 24;
            this.passwordTextBox.Text = "storedCredentials";
            this.passwordTextBox.Visible = false;
            // 
            // userNameTextBox
            // 
            this.userNameTextBox.Location = new System.Drawing.Point(140, 19);
            this.userNameTextBox.Name = "userNameTextBox";
            this.userNameTextBox.Size = new System.Drawing.Size(250, 20);
            this.userNameTextBox.TabIndex = 22;
            this.userNameTextBox.Visible = false;
            // 
            // userLabel
            // 
            this.userLabel.AutoSize = true;
            this.userLabel.Location = new System.Drawing.Point(4, 22);
            this.userLabel.Name = "userLabel";
            this.userLabel.Size = new System.Drawing.Size(63, 13);
            this.userLabel.TabIndex = 21;
            this.userLabel.Text = "User Name:";
            // 
            // pictureBox
            // 
            this.pictureBox.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox.Image")));
            this.pictureBox.Location = new System.Drawing.Point(437, 168);
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.Size = new System.Drawing.Size(63, 65);
            this.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pictureBox.TabIndex = 54;
            this.pictureBox.TabStop = false;
            // 
            // loadingImage
            // 
            this.loadingImage.Image = global::SPInsightConsole.Properties.Resources.Loading;
            this.loadingImage.Location = new System.Drawing.Point(253, 359);
            this.loadingImage.Name = "loadingImage";
            this.loadingImage.Size = new System.Drawing.Size(16, 11);
            this.loadingImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.loadingImage.TabIndex = 52;
            this.loadingImage.TabStop = false;
            this.loadingImage.Visible = false;
            // 
            // stopButton
            // 
            this.stopButton.Location = new System.Drawing.Point(367, 355);
            this.stopButton.Name = "stopButton";
            this.stopButton.Size = new System.Drawing.Size(71, 23);
            this.stopButton.TabIndex = 51;
            this.stopButton.Text = "Stop";
            this.stopButton.UseVisualStyleBackColor = true;
            this.stopButton.Click += new System.EventHandler(this.stopButton_Click);
            // 
            // startButton
            // 
            this.startButton.Location = new System.Drawing.Point(275, 355);
            this.startButton.Name = "startButton";
            this.startButton.Size = new System.Drawing.Size(71, 23);
            this.startButton.TabIndex = 50;
            this.startButton.Text = "Start";
            this.startButton.UseVisualStyleBackColor = true;
            this.startButton.Click += new System.EventHandler(this.startButton_Click);
            // 
            // memoryTextPanel
            // 
            this.memoryTextPanel.Controls.Add(this.memoryTextbox);
            this.memoryTextPanel.Controls.Add(this.MemoryLabel);
            this.memoryTextPanel.Controls.Add(this.cpuUsagetext);
            this.memoryTextPanel.Controls.Add(this.cpuUsageLabel);
            this.memoryTextPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.memoryTextPanel.Location = new System.Drawing.Point(0, 417);
            this.memoryTextPanel.Name = "memoryTextPanel";
            this.memoryTextPanel.Size = new System.Drawing.Size(520, 192);
            this.memoryTextPanel.TabIndex = 42;
            // 
            // memoryTextbox
            // 
            this.memoryTextbox.Location = new System.Drawing.Point(159, 47);
            this.memoryTextbox.Name = "memoryTextbox";
            this.memoryTextbox.ReadOnly = true;
            this.memoryTextbox.Size = new System.Drawing.Size(249, 20);
            this.memoryTextbox.TabIndex = 26;
            this.memoryTextbox.Visible = false;
            // 
            // MemoryLabel
            // 
            this.MemoryLabel.AutoSize = true;
            this.MemoryLabel.Location = new System.Drawing.Point(24, 47);
            this.MemoryLabel.Name = "MemoryLabel";
            this.MemoryLabel.Size = new System.Drawing.Size(47, 13);
            this.MemoryLabel.TabIndex = 25;
            this.MemoryLabel.Text = "Memory:";
            // 
            // cpuUsagetext
            // 
            this.cpuUsagetext.Location = new System.Drawing.Point(159, 12);
            this.cpuUsagetext.Name = "cpuUsagetext";
            this.cpuUsagetext.ReadOnly = true;
            this.cpuUsagetext.Size = new System.Drawing.Size(249, 20);
            this.cpuUsagetext.TabIndex = 24;
            this.cpuUsagetext.Visible = false;
            // 
            // cpuUsageLabel
            // 
            this.cpuUsageLabel.AutoSize = true;
            this.cpuUsageLabel.Location = new System.Drawing.Point(23, 15);
            this.cpuUsageLabel.Name = "cpuUsageLabel";
            this.cpuUsageLabel.Size = new System.Drawing.Size(66, 13);
            this.cpuUsageLabel.TabIndex = 23;
            this.cpuUsageLabel.Text = "CPU Usage:";
            // 
            // refreshTimer
            // 
            this.refreshTimer.Interval = 1000;
            this.refreshTimer.Tick += new System.EventHandler(this.refreshTimer_Tick);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.statusLabel});
            this.statusStrip1.Location = new System.Drawing.Point(0, 594);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(1194, 22);
            this.statusStrip1.TabIndex = 17;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // statusLabel
            // 
            this.statusLabel.Name = "statusLabel";
            this.statusLabel.Size = new System.Drawing.Size(67, 17);
            this.statusLabel.Text = "Not Started";
            // 
            // AgentConsole
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1194, 616);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.MainPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AgentConsole";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Dockit SharePoint Manager Service Console";
            this.Load += new System.EventHandler(this.AgentConsole_Load);
            this.MainPanel.ResumeLayout(false);
            this.IconContentPanel.ResumeLayout(false);
            this.TopPanel.ResumeLayout(false);
            this.IconPanel.ResumeLayout(false);
            this.MainPanelForChart.ResumeLayout(false);
            this.splitContainer.Panel1.ResumeLayout(false);
            this.splitContainer.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer)).EndInit();
            this.splitContainer.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.lineChart)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.memoryChart)).EndInit();
            this.ConfigDetailpanel.ResumeLayout(false);
            this.ConfigurationSettingPane.ResumeLayout(false);
            this.ConfigurationSettingPane.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.loadingImage)).EndInit();
            this.memoryTextPanel.ResumeLayout(false);
            this.memoryTextPanel.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        private System.Windows.Forms.Panel MainPanel;
        private System.Windows.Forms.Panel IconContentPanel;
        private System.Windows.Forms.Panel TopPanel;
        protected System.Windows.Forms.Label contentLabel;
        private System.Windows.Forms.Panel IconPanel;
        private System.Windows.Forms.Button HelpBtn;
        private System.Windows.Forms.Button AboutBtn;
        public System.Management.ManagementObject ServiceManagementObject;
        internal System.Windows.Forms.Timer refreshTimer;
        private System.Windows.Forms.Panel MainPanelForChart;
        private System.Windows.Forms.SplitContainer splitContainer;
        private System.Windows.Forms.DataVisualization.Charting.Chart lineChart;
        private System.Windows.Forms.DataVisualization.Charting.Chart memoryChart;
        private System.Windows.Forms.Panel ConfigDetailpanel;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel statusLabel;
        private System.Windows.Forms.Panel memoryTextPanel;
        private System.Windows.Forms.TextBox memoryTextbox;
        private System.Windows.Forms.Label MemoryLabel;
        private System.Windows.Forms.TextBox cpuUsagetext;
        private System.Windows.Forms.Label cpuUsageLabel;
        private System.Windows.Forms.Panel ConfigurationSettingPane;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.TextBox serverNameTextBox;
        private System.Windows.Forms.Label serverLabel;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox portNumberTextBox;
        private System.Windows.Forms.Label ApplicationData;
        private System.Windows.Forms.Label ConnectionStatusLabel;
        private System.Windows.Forms.Label NoteLabel;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label jobCount;
        private System.Windows.Forms.Label jobRunningLabel;
        private System.Windows.Forms.TextBox confirmPasswordTextBox;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox passwordTextBox;
        private System.Windows.Forms.TextBox userNameTextBox;
        private System.Windows.Forms.Label userLabel;
        private System.Windows.Forms.PictureBox pictureBox;
        private System.Windows.Forms.PictureBox loadingImage;
        private System.Windows.Forms.Button stopButton;
        private System.Windows.Forms.Button startButton;
    }
}
