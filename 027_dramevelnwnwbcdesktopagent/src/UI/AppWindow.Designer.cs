namespace dramevel.nw.nwbc.desktopagent.UI
{
    partial class AppWindow
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AppWindow));
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this._tvContextMenuServer = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuItemServerCloseAll = new System.Windows.Forms.ToolStripMenuItem();
            this._tvContextMenuWindow = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuItemWindowActivate = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemWindowAddNewTab = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemWindowClose = new System.Windows.Forms.ToolStripMenuItem();
            this._tvContextMenuTab = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuItemTabActivate = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemTabSelect = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemTabClose = new System.Windows.Forms.ToolStripMenuItem();
            this._tvContextMenuAgent = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuItemAgentCloseAll = new System.Windows.Forms.ToolStripMenuItem();
            this._tvShellWnds = new System.Windows.Forms.TreeView();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.tbFilter = new System.Windows.Forms.TextBox();
            this._lvConnections = new System.Windows.Forms.ListView();
            this.colName = new System.Windows.Forms.ColumnHeader();
            this.colSID = new System.Windows.Forms.ColumnHeader();
            this.colType = new System.Windows.Forms.ColumnHeader();
            this._outBox = new System.Windows.Forms.RichTextBox();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.showTraceToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.showTraceToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.panel1 = new System.Windows.Forms.Panel();
            this.timer = new System.Windows.Forms.Timer(this.components);
            this._traceBox = new System.Windows.Forms.RichTextBox();
            this.mainSplitContainer = new System.Windows.Forms.SplitContainer();
            this._tvContextMenuServer.SuspendLayout();
            this._tvContextMenuWindow.SuspendLayout();
            this._tvContextMenuTab.SuspendLayout();
            this._tvContextMenuAgent.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).BeginInit();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.menuStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mainSplitContainer)).BeginInit();
            this.mainSplitContainer.Panel1.SuspendLayout();
            this.mainSplitContainer.Panel2.SuspendLayout();
            this.mainSplitContainer.SuspendLayout();
            this.SuspendLayout();
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "Offline");
            this.imageList.Images.SetKeyName(1, "Online");
            this.imageList.Images.SetKeyName(2, "Agent");
            this.imageList.Images.SetKeyName(3, "Server");
            this.imageList.Images.SetKeyName(4, "Window");
            this.imageList.Images.SetKeyName(5, "Tab");
            this.imageList.Images.SetKeyName(6, "ActiveTab.png");
            this.imageList.Images.SetKeyName(7, "window-active.png");
            // 
            // _tvContextMenuServer
            // 
            this._tvContextMenuServer.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemServerCloseAll});
            this._tvContextMenuServer.Name = "_tvContextMenuServer";
            this._tvContextMenuServer.Size = new System.Drawing.Size(121, 26);
            // 
            // menuItemServerCloseAll
            // 
            this.menuItemServerCloseAll.Name = "menuItemServerCloseAll";
            this.menuItemServerCloseAll.Size = new System.Drawing.Size(120, 22);
            this.menuItemServerCloseAll.Text = "Close All";
            this.menuItemServerCloseAll.Click += new System.EventHandler(this.MenuItemServerCloseAllClick);
            // 
            // _tvContextMenuWindow
            // 
            this._tvContextMenuWindow.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemWindowActivate,
            this.menuItemWindowAddNewTab,
            this.toolStripMenuItem3,
            this.menuItemWindowClose});
            this._tvContextMenuWindow.Name = "_tvContextMenuWindow";
            this._tvContextMenuWindow.Size = new System.Drawing.Size(147, 76);
            // 
            // menuItemWindowActivate
            // 
            this.menuItemWindowActivate.Name = "menuItemWindowActivate";
            this.menuItemWindowActivate.Size = new System.Drawing.Size(146, 22);
            this.menuItemWindowActivate.Text = "Activate";
            this.menuItemWindowActivate.Click += new System.EventHandler(this.MenuItemWindowActivateClick);
            // 
            // menuItemWindowAddNewTab
            // 
            this.menuItemWindowAddNewTab.Name = "menuItemWindowAddNewTab";
            this.menuItemWindowAddNewTab.Size = new System.Drawing.Size(146, 22);
            this.menuItemWindowAddNewTab.Text = "Add New Tab";
            this.menuItemWindowAddNewTab.Click += new System.EventHandler(this.MenuItemWindowAddNewTabClick);
            // 
            // toolStripMenuItem3
            // 
            this.toolStripMenuItem3.Name = "toolStripMenuItem3";
            this.toolStripMenuItem3.Size = new System.Drawing.Size(143, 6);
            // 
            // menuItemWindowClose
            // 
            this.menuItemWindowClose.Name = "menuItemWindowClose";
            this.menuItemWindowClose.Size = new System.Drawing.Size(146, 22);
            this.menuItemWindowClose.Text = "Close";
            this.menuItemWindowClose.Click += new System.EventHandler(this.MenuItemWindowCloseClick);
            // 
            // _tvContextMenuTab
            // 
            this._tvContextMenuTab.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemTabActivate,
            this.menuItemTabSelect,
            this.toolStripMenuItem4,
            this.menuItemTabClose});
            this._tvContextMenuTab.Name = "_tvContextMenuTab";
            this._tvContextMenuTab.Size = new System.Drawing.Size(118, 76);
            // 
            // menuItemTabActivate
            // 
            this.menuItemTabActivate.Name = "menuItemTabActivate";
            this.menuItemTabActivate.Size = new System.Drawing.Size(117, 22);
            this.menuItemTabActivate.Text = "Activate";
            this.menuItemTabActivate.Click += new System.EventHandler(this.MenuItemTabActivateClick);
            // 
            // menuItemTabSelect
            // 
            this.menuItemTabSelect.Name = "menuItemTabSelect";
            this.menuItemTabSelect.Size = new System.Drawing.Size(117, 22);
            this.menuItemTabSelect.Text = "Select";
            this.menuItemTabSelect.Click += new System.EventHandler(this.MenuItemTabSelectClick);
            // 
            // toolStripMenuItem4
            // 
            this.toolStripMenuItem4.Name = "toolStripMenuItem4";
            this.toolStripMenuItem4.Size = new System.Drawing.Size(114, 6);
            // 
            // menuItemTabClose
            // 
            this.menuItemTabClose.Name = "menuItemTabClose";
            this.menuItemTabClose.Size = new System.Drawing.Size(117, 22);
            this.menuItemTabClose.Text = "Close";
            this.menuItemTabClose.Click += new System.EventHandler(this.MenuItemTabCloseClick);
            // 
            // _tvContextMenuAgent
            // 
            this._tvContextMenuAgent.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemAgentCloseAll});
            this._tvContextMenuAgent.Name = "_tvContextMenuAgent";
            this._tvContextMenuAgent.Size = new System.Drawing.Size(121, 26);
            // 
            // menuItemAgentCloseAll
            // 
            this.menuItemAgentCloseAll.Name = "menuItemAgentCloseAll";
            this.menuItemAgentCloseAll.Size = new System.Drawing.Size(120, 22);
            this.menuItemAgentCloseAll.Text = "Close All";
            this.menuItemAgentCloseAll.Click += new System.EventHandler(this.MenuItemAgentCloseAllClick);
            // 
            // _tvShellWnds
            // 
            this._tvShellWnds.Dock = System.Windows.Forms.DockStyle.Fill;
            this._tvShellWnds.ImageIndex = 0;
            this._tvShellWnds.ImageList = this.imageList;
            this._tvShellWnds.Location = new System.Drawing.Point(0, 24);
            this._tvShellWnds.Name = "_tvShellWnds";
            this._tvShellWnds.SelectedImageIndex = 0;
            this._tvShellWnds.Size = new System.Drawing.Size(268, 336);
            this._tvShellWnds.TabIndex = 1;
            this._tvShellWnds.MouseClick += new System.Windows.Forms.MouseEventHandler(this.TvShellWndsMouseClick);
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.IsSplitterFixed = true;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.splitContainer2);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this._tvShellWnds);
            this.splitContainer1.Panel2.Controls.Add(this.menuStrip1);
            this.splitContainer1.Size = new System.Drawing.Size(608, 360);
            this.splitContainer1.SplitterDistance = 339;
            this.splitContainer1.SplitterWidth = 1;
            this.splitContainer1.TabIndex = 4;
            // 
            // splitContainer2
            // 
            this.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer2.Location = new System.Drawing.Point(0, 0);
            this.splitContainer2.Name = "splitContainer2";
            this.splitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer2.Panel1
            // 
            this.splitContainer2.Panel1.Controls.Add(this.tbFilter);
            this.splitContainer2.Panel1.Controls.Add(this._lvConnections);
            // 
            // splitContainer2.Panel2
            // 
            this.splitContainer2.Panel2.Controls.Add(this._outBox);
            this.splitContainer2.Size = new System.Drawing.Size(339, 360);
            this.splitContainer2.SplitterDistance = 206;
            this.splitContainer2.TabIndex = 1;
            // 
            // tbFilter
            // 
            this.tbFilter.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tbFilter.Location = new System.Drawing.Point(3, 3);
            this.tbFilter.Name = "tbFilter";
            this.tbFilter.Size = new System.Drawing.Size(335, 20);
            this.tbFilter.TabIndex = 1;
            this.tbFilter.TextChanged += new System.EventHandler(this.tbFilter_TextChanged);
            // 
            // _lvConnections
            // 
            this._lvConnections.Alignment = System.Windows.Forms.ListViewAlignment.Default;
            this._lvConnections.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this._lvConnections.AutoArrange = false;
            this._lvConnections.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colName,
            this.colSID,
            this.colType});
            this._lvConnections.Location = new System.Drawing.Point(0, 26);
            this._lvConnections.MultiSelect = false;
            this._lvConnections.Name = "_lvConnections";
            this._lvConnections.Size = new System.Drawing.Size(343, 180);
            this._lvConnections.SmallImageList = this.imageList;
            this._lvConnections.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this._lvConnections.TabIndex = 0;
            this._lvConnections.UseCompatibleStateImageBehavior = false;
            this._lvConnections.View = System.Windows.Forms.View.Details;
            this._lvConnections.SelectedIndexChanged += new System.EventHandler(this.LvConnectionsSelectedIndexChanged);
            this._lvConnections.DoubleClick += new System.EventHandler(this.LvConnectionsDoubleClick);
            // 
            // colName
            // 
            this.colName.Text = "Name";
            this.colName.Width = 40;
            // 
            // colSID
            // 
            this.colSID.Text = "System ID";
            this.colSID.Width = 25;
            // 
            // colType
            // 
            this.colType.Text = "Type";
            this.colType.Width = 25;
            // 
            // _outBox
            // 
            this._outBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._outBox.Location = new System.Drawing.Point(0, 0);
            this._outBox.Name = "_outBox";
            this._outBox.Size = new System.Drawing.Size(339, 150);
            this._outBox.TabIndex = 0;
            this._outBox.Text = "";
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.showTraceToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(268, 24);
            this.menuStrip1.TabIndex = 2;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // showTraceToolStripMenuItem
            // 
            this.showTraceToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.showTraceToolStripMenuItem1});
            this.showTraceToolStripMenuItem.Name = "showTraceToolStripMenuItem";
            this.showTraceToolStripMenuItem.Size = new System.Drawing.Size(44, 20);
            this.showTraceToolStripMenuItem.Text = "View";
            // 
            // showTraceToolStripMenuItem1
            // 
            this.showTraceToolStripMenuItem1.CheckOnClick = true;
            this.showTraceToolStripMenuItem1.Name = "showTraceToolStripMenuItem1";
            this.showTraceToolStripMenuItem1.Size = new System.Drawing.Size(135, 22);
            this.showTraceToolStripMenuItem1.Text = "Show Trace";
            this.showTraceToolStripMenuItem1.Click += new System.EventHandler(this.showTraceToolStripMenuItem1_Click);
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.panel1.Cursor = System.Windows.Forms.Cursors.Hand;
            this.panel1.Dock = System.Windows.Forms.DockStyle.Left;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(6, 506);
            this.panel1.TabIndex = 2;
            this.panel1.Click += new System.EventHandler(this.Panel1Click);
            // 
            // timer
            // 
            this.timer.Interval = 800;
            this.timer.Tick += new System.EventHandler(this.timer_Tick);
            // 
            // _traceBox
            // 
            this._traceBox.BackColor = System.Drawing.Color.WhiteSmoke;
            this._traceBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._traceBox.Location = new System.Drawing.Point(0, 0);
            this._traceBox.Name = "_traceBox";
            this._traceBox.Size = new System.Drawing.Size(608, 142);
            this._traceBox.TabIndex = 3;
            this._traceBox.Text = "";
            // 
            // mainSplitContainer
            // 
            this.mainSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mainSplitContainer.Location = new System.Drawing.Point(6, 0);
            this.mainSplitContainer.Name = "mainSplitContainer";
            this.mainSplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // mainSplitContainer.Panel1
            // 
            this.mainSplitContainer.Panel1.Controls.Add(this.splitContainer1);
            // 
            // mainSplitContainer.Panel2
            // 
            this.mainSplitContainer.Panel2.Controls.Add(this._traceBox);
            this.mainSplitContainer.Size = new System.Drawing.Size(608, 506);
            this.mainSplitContainer.SplitterDistance = 360;
            this.mainSplitContainer.TabIndex = 5;
            // 
            // AppWindow
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(614, 506);
            this.Controls.Add(this.mainSplitContainer);
            this.Controls.Add(this.panel1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "AppWindow";
            this.Text = "NWBC Desktop Agent";
            this._tvContextMenuServer.ResumeLayout(false);
            this._tvContextMenuWindow.ResumeLayout(false);
            this._tvContextMenuTab.ResumeLayout(false);
            this._tvContextMenuAgent.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel1.PerformLayout();
            this.splitContainer2.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).EndInit();
            this.splitContainer2.ResumeLayout(false);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.mainSplitContainer.Panel1.ResumeLayout(false);
            this.mainSplitContainer.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mainSplitContainer)).EndInit();
            this.mainSplitContainer.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.ContextMenuStrip _tvContextMenuServer;
        private System.Windows.Forms.ToolStripMenuItem menuItemServerCloseAll;
        private System.Windows.Forms.ContextMenuStrip _tvContextMenuWindow;
        private System.Windows.Forms.ToolStripMenuItem menuItemWindowActivate;
        private System.Windows.Forms.ToolStripMenuItem menuItemWindowAddNewTab;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
        private System.Windows.Forms.ToolStripMenuItem menuItemWindowClose;
        private System.Windows.Forms.ContextMenuStrip _tvContextMenuTab;
        private System.Windows.Forms.ToolStripMenuItem menuItemTabActivate;
        private System.Windows.Forms.ToolStripMenuItem menuItemTabSelect;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
        private System.Windows.Forms.ToolStripMenuItem menuItemTabClose;
        private System.Windows.Forms.ContextMenuStrip _tvContextMenuAgent;
        private System.Windows.Forms.ToolStripMenuItem menuItemAgentCloseAll;
        private System.Windows.Forms.TreeView _tvShellWnds;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private System.Windows.Forms.ListView _lvConnections;
        private System.Windows.Forms.ColumnHeader colName;
        private System.Windows.Forms.ColumnHeader colSID;
        private System.Windows.Forms.ColumnHeader colType;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.RichTextBox _outBox;
        private System.Windows.Forms.TextBox tbFilter;
        private System.Windows.Forms.Timer timer;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem showTraceToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem showTraceToolStripMenuItem1;
        private System.Windows.Forms.RichTextBox _traceBox;
        private System.Windows.Forms.SplitContainer mainSplitContainer;
    }
}
