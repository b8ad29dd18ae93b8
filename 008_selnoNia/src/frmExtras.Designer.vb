Partial Class frmExtras
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lnkESBHistory = New System.Windows.Forms.LinkLabel()
        Me.lblGullyHistory = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel4 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel5 = New System.Windows.Forms.LinkLabel()
        Me.lnkBuildArchive = New System.Windows.Forms.LinkLabel()
        Me.lnkManualWMS = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel6 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel7 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel8 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel9 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel10 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel11 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel12 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel13 = New System.Windows.Forms.LinkLabel()
        Me.txtSingle = New System.Windows.Forms.TextBox()
        Me.txtMultiple = New System.Windows.Forms.TextBox()
        Me.LinkLabel14 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel15 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel16 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel17 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel18 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel19 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel20 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel21 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel22 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel23 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel24 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel25 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel26 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel27 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel28 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel29 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel30 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel31 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel32 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel33 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel34 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel35 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel36 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel37 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel38 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel39 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel40 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel41 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel42 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel43 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel44 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel45 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel46 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel47 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel48 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel49 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel50 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel51 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel52 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel53 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel54 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel55 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel56 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel57 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel58 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel59 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel60 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel61 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel62 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel63 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel64 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel65 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel66 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel67 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel68 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel69 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel70 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel71 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel72 = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'lnkESBHistory
        '
        Me.lnkESBHistory.AutoSize = True
        Me.lnkESBHistory.Location = New System.Drawing.Point(12, 9)
        Me.lnkESBHistory.Name = "lnkESBHistory"
        Me.lnkESBHistory.Size = New System.Drawing.Size(97, 13)
        Me.lnkESBHistory.TabIndex = 0
        Me.lnkESBHistory.TabStop = True
        Me.lnkESBHistory.Text = "Create ESB History"
        '
        'lblGullyHistory
        '
        Me.lblGullyHistory.AutoSize = True
        Me.lblGullyHistory.Location = New System.Drawing.Point(12, 32)
        Me.lblGullyHistory.Name = "lblGullyHistory"
        Me.lblGullyHistory.Size = New System.Drawing.Size(99, 13)
        Me.lblGullyHistory.TabIndex = 1
        Me.lblGullyHistory.TabStop = True
        Me.lblGullyHistory.Text = "Create Gully History"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(12, 58)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(103, 13)
        Me.LinkLabel1.TabIndex = 2
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Create Potree Batch"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(12, 83)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(88, 13)
        Me.LinkLabel2.TabIndex = 3
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Replay ESB Files"
        '
        'LinkLabel3
        '
        Me.LinkLabel3.AutoSize = True
        Me.LinkLabel3.Location = New System.Drawing.Point(12, 106)
        Me.LinkLabel3.Name = "LinkLabel3"
        Me.LinkLabel3.Size = New System.Drawing.Size(124, 13)
        Me.LinkLabel3.TabIndex = 4
        Me.LinkLabel3.TabStop = True
        Me.LinkLabel3.Text = "Build K-Servies Structure"
        '
        'LinkLabel4
        '
        Me.LinkLabel4.AutoSize = True
        Me.LinkLabel4.Location = New System.Drawing.Point(12, 153)
        Me.LinkLabel4.Name = "LinkLabel4"
        Me.LinkLabel4.Size = New System.Drawing.Size(123, 13)
        Me.LinkLabel4.TabIndex = 5
        Me.LinkLabel4.TabStop = True
        Me.LinkLabel4.Text = "Build OSTN compressed"
        '
        'LinkLabel5
        '
        Me.LinkLabel5.AutoSize = True
        Me.LinkLabel5.Location = New System.Drawing.Point(13, 177)
        Me.LinkLabel5.Name = "LinkLabel5"
        Me.LinkLabel5.Size = New System.Drawing.Size(99, 13)
        Me.LinkLabel5.TabIndex = 6
        Me.LinkLabel5.TabStop = True
        Me.LinkLabel5.Text = "Update DDC Forms"
        '
        'lnkBuildArchive
        '
        Me.lnkBuildArchive.AutoSize = True
        Me.lnkBuildArchive.Location = New System.Drawing.Point(12, 200)
        Me.lnkBuildArchive.Name = "lnkBuildArchive"
        Me.lnkBuildArchive.Size = New System.Drawing.Size(93, 13)
        Me.lnkBuildArchive.TabIndex = 7
        Me.lnkBuildArchive.TabStop = True
        Me.lnkBuildArchive.Text = "Build ESB Archive"
        '
        'lnkManualWMS
        '
        Me.lnkManualWMS.AutoSize = True
        Me.lnkManualWMS.Location = New System.Drawing.Point(12, 226)
        Me.lnkManualWMS.Name = "lnkManualWMS"
        Me.lnkManualWMS.Size = New System.Drawing.Size(106, 13)
        Me.lnkManualWMS.TabIndex = 8
        Me.lnkManualWMS.TabStop = True
        Me.lnkManualWMS.Text = "Manual WMS Cache"
        '
        'LinkLabel6
        '
        Me.LinkLabel6.AutoSize = True
        Me.LinkLabel6.Location = New System.Drawing.Point(13, 251)
        Me.LinkLabel6.Name = "LinkLabel6"
        Me.LinkLabel6.Size = New System.Drawing.Size(137, 13)
        Me.LinkLabel6.TabIndex = 9
        Me.LinkLabel6.TabStop = True
        Me.LinkLabel6.Text = "Find Intensity Adjusted Files"
        '
        'LinkLabel7
        '
        Me.LinkLabel7.AutoSize = True
        Me.LinkLabel7.Location = New System.Drawing.Point(13, 275)
        Me.LinkLabel7.Name = "LinkLabel7"
        Me.LinkLabel7.Size = New System.Drawing.Size(65, 13)
        Me.LinkLabel7.TabIndex = 10
        Me.LinkLabel7.TabStop = True
        Me.LinkLabel7.Text = "BMP to JPG"
        '
        'LinkLabel8
        '
        Me.LinkLabel8.AutoSize = True
        Me.LinkLabel8.Location = New System.Drawing.Point(13, 128)
        Me.LinkLabel8.Name = "LinkLabel8"
        Me.LinkLabel8.Size = New System.Drawing.Size(163, 13)
        Me.LinkLabel8.TabIndex = 11
        Me.LinkLabel8.TabStop = True
        Me.LinkLabel8.Text = "Embed Roadname into Pano JFL"
        '
        'LinkLabel9
        '
        Me.LinkLabel9.AutoSize = True
        Me.LinkLabel9.Location = New System.Drawing.Point(13, 302)
        Me.LinkLabel9.Name = "LinkLabel9"
        Me.LinkLabel9.Size = New System.Drawing.Size(81, 13)
        Me.LinkLabel9.TabIndex = 12
        Me.LinkLabel9.TabStop = True
        Me.LinkLabel9.Text = "Split Large Files"
        '
        'LinkLabel10
        '
        Me.LinkLabel10.AutoSize = True
        Me.LinkLabel10.Location = New System.Drawing.Point(13, 324)
        Me.LinkLabel10.Name = "LinkLabel10"
        Me.LinkLabel10.Size = New System.Drawing.Size(83, 13)
        Me.LinkLabel10.TabIndex = 13
        Me.LinkLabel10.TabStop = True
        Me.LinkLabel10.Text = "Test Geoid Calc"
        '
        'LinkLabel11
        '
        Me.LinkLabel11.AutoSize = True
        Me.LinkLabel11.Location = New System.Drawing.Point(189, 9)
        Me.LinkLabel11.Name = "LinkLabel11"
        Me.LinkLabel11.Size = New System.Drawing.Size(64, 13)
        Me.LinkLabel11.TabIndex = 14
        Me.LinkLabel11.TabStop = True
        Me.LinkLabel11.Text = "JPG Upload"
        '
        'LinkLabel12
        '
        Me.LinkLabel12.AutoSize = True
        Me.LinkLabel12.Location = New System.Drawing.Point(189, 32)
        Me.LinkLabel12.Name = "LinkLabel12"
        Me.LinkLabel12.Size = New System.Drawing.Size(104, 13)
        Me.LinkLabel12.TabIndex = 15
        Me.LinkLabel12.TabStop = True
        Me.LinkLabel12.Text = "BraroRex CSV to JFL"
        '
        'LinkLabel13
        '
        Me.LinkLabel13.AutoSize = True
        Me.LinkLabel13.Location = New System.Drawing.Point(191, 58)
        Me.LinkLabel13.Name = "LinkLabel13"
        Me.LinkLabel13.Size = New System.Drawing.Size(50, 13)
        Me.LinkLabel13.TabIndex = 16
        Me.LinkLabel13.TabStop = True
        Me.LinkLabel13.Text = "AsciiTest"
        '
        'txtSingle
        '
        Me.txtSingle.Location = New System.Drawing.Point(332, 15)
        Me.txtSingle.Multiline = True
        Me.txtSingle.Name = "txtSingle"
        Me.txtSingle.Size = New System.Drawing.Size(216, 125)
        Me.txtSingle.TabIndex = 17
        '
        'txtMultiple
        '
        Me.txtMultiple.Location = New System.Drawing.Point(326, 153)
        Me.txtMultiple.Multiline = True
        Me.txtMultiple.Name = "txtMultiple"
        Me.txtMultiple.Size = New System.Drawing.Size(216, 125)
        Me.txtMultiple.TabIndex = 18
        '
        'LinkLabel14
        '
        Me.LinkLabel14.AutoSize = True
        Me.LinkLabel14.Location = New System.Drawing.Point(329, 143)
        Me.LinkLabel14.Name = "LinkLabel14"
        Me.LinkLabel14.Size = New System.Drawing.Size(91, 13)
        Me.LinkLabel14.TabIndex = 19
        Me.LinkLabel14.TabStop = True
        Me.LinkLabel14.Text = "Duplicate Section"
        '
        'LinkLabel15
        '
        Me.LinkLabel15.AutoSize = True
        Me.LinkLabel15.Location = New System.Drawing.Point(189, 83)
        Me.LinkLabel15.Name = "LinkLabel15"
        Me.LinkLabel15.Size = New System.Drawing.Size(78, 13)
        Me.LinkLabel15.TabIndex = 20
        Me.LinkLabel15.TabStop = True
        Me.LinkLabel15.Text = "Transform Test"
        '
        'LinkLabel16
        '
        Me.LinkLabel16.AutoSize = True
        Me.LinkLabel16.Location = New System.Drawing.Point(189, 106)
        Me.LinkLabel16.Name = "LinkLabel16"
        Me.LinkLabel16.Size = New System.Drawing.Size(80, 13)
        Me.LinkLabel16.TabIndex = 21
        Me.LinkLabel16.TabStop = True
        Me.LinkLabel16.Text = "Fix CountrySide"
        '
        'LinkLabel17
        '
        Me.LinkLabel17.AutoSize = True
        Me.LinkLabel17.Location = New System.Drawing.Point(191, 128)
        Me.LinkLabel17.Name = "LinkLabel17"
        Me.LinkLabel17.Size = New System.Drawing.Size(118, 13)
        Me.LinkLabel17.TabIndex = 22
        Me.LinkLabel17.TabStop = True
        Me.LinkLabel17.Text = "CountrySide PolyCheck"
        '
        'LinkLabel18
        '
        Me.LinkLabel18.AutoSize = True
        Me.LinkLabel18.Location = New System.Drawing.Point(191, 153)
        Me.LinkLabel18.Name = "LinkLabel18"
        Me.LinkLabel18.Size = New System.Drawing.Size(121, 13)
        Me.LinkLabel18.TabIndex = 23
        Me.LinkLabel18.TabStop = True
        Me.LinkLabel18.Text = "Gen RenbeRia Forms"
        '
        'LinkLabel19
        '
        Me.LinkLabel19.AutoSize = True
        Me.LinkLabel19.Location = New System.Drawing.Point(189, 177)
        Me.LinkLabel19.Name = "LinkLabel19"
        Me.LinkLabel19.Size = New System.Drawing.Size(142, 13)
        Me.LinkLabel19.TabIndex = 24
        Me.LinkLabel19.TabStop = True
        Me.LinkLabel19.Text = "Gen RenbeRia Conditions"
        '
        'LinkLabel20
        '
        Me.LinkLabel20.AutoSize = True
        Me.LinkLabel20.Location = New System.Drawing.Point(191, 200)
        Me.LinkLabel20.Name = "LinkLabel20"
        Me.LinkLabel20.Size = New System.Drawing.Size(75, 13)
        Me.LinkLabel20.TabIndex = 25
        Me.LinkLabel20.TabStop = True
        Me.LinkLabel20.Text = "Fix MX images"
        '
        'LinkLabel21
        '
        Me.LinkLabel21.AutoSize = True
        Me.LinkLabel21.Location = New System.Drawing.Point(194, 226)
        Me.LinkLabel21.Name = "LinkLabel21"
        Me.LinkLabel21.Size = New System.Drawing.Size(110, 13)
        Me.LinkLabel21.TabIndex = 26
        Me.LinkLabel21.TabStop = True
        Me.LinkLabel21.Text = "Reorg Projection Files"
        '
        'LinkLabel22
        '
        Me.LinkLabel22.AutoSize = True
        Me.LinkLabel22.Location = New System.Drawing.Point(194, 251)
        Me.LinkLabel22.Name = "LinkLabel22"
        Me.LinkLabel22.Size = New System.Drawing.Size(112, 13)
        Me.LinkLabel22.TabIndex = 27
        Me.LinkLabel22.TabStop = True
        Me.LinkLabel22.Text = "RenbeRia Analysis"
        '
        'LinkLabel23
        '
        Me.LinkLabel23.AutoSize = True
        Me.LinkLabel23.Location = New System.Drawing.Point(194, 275)
        Me.LinkLabel23.Name = "LinkLabel23"
        Me.LinkLabel23.Size = New System.Drawing.Size(85, 13)
        Me.LinkLabel23.TabIndex = 28
        Me.LinkLabel23.TabStop = True
        Me.LinkLabel23.Text = "Find DAC Match"
        '
        'LinkLabel24
        '
        Me.LinkLabel24.AutoSize = True
        Me.LinkLabel24.Location = New System.Drawing.Point(189, 305)
        Me.LinkLabel24.Name = "LinkLabel24"
        Me.LinkLabel24.Size = New System.Drawing.Size(77, 13)
        Me.LinkLabel24.TabIndex = 29
        Me.LinkLabel24.TabStop = True
        Me.LinkLabel24.Text = "Trim To Bound"
        '
        'LinkLabel25
        '
        Me.LinkLabel25.AutoSize = True
        Me.LinkLabel25.Location = New System.Drawing.Point(194, 324)
        Me.LinkLabel25.Name = "LinkLabel25"
        Me.LinkLabel25.Size = New System.Drawing.Size(110, 13)
        Me.LinkLabel25.TabIndex = 30
        Me.LinkLabel25.TabStop = True
        Me.LinkLabel25.Text = "Future Networks Prep"
        '
        'LinkLabel26
        '
        Me.LinkLabel26.AutoSize = True
        Me.LinkLabel26.Location = New System.Drawing.Point(329, 302)
        Me.LinkLabel26.Name = "LinkLabel26"
        Me.LinkLabel26.Size = New System.Drawing.Size(88, 13)
        Me.LinkLabel26.TabIndex = 31
        Me.LinkLabel26.TabStop = True
        Me.LinkLabel26.Text = "DeDup Dalvenix"
        '
        'LinkLabel27
        '
        Me.LinkLabel27.AutoSize = True
        Me.LinkLabel27.Location = New System.Drawing.Point(13, 346)
        Me.LinkLabel27.Name = "LinkLabel27"
        Me.LinkLabel27.Size = New System.Drawing.Size(56, 13)
        Me.LinkLabel27.TabIndex = 32
        Me.LinkLabel27.TabStop = True
        Me.LinkLabel27.Text = "XLStoJSN"
        '
        'LinkLabel28
        '
        Me.LinkLabel28.AutoSize = True
        Me.LinkLabel28.Location = New System.Drawing.Point(191, 346)
        Me.LinkLabel28.Name = "LinkLabel28"
        Me.LinkLabel28.Size = New System.Drawing.Size(68, 13)
        Me.LinkLabel28.TabIndex = 33
        Me.LinkLabel28.TabStop = True
        Me.LinkLabel28.Text = "Validate JSN"
        '
        'LinkLabel29
        '
        Me.LinkLabel29.AutoSize = True
        Me.LinkLabel29.Location = New System.Drawing.Point(194, 368)
        Me.LinkLabel29.Name = "LinkLabel29"
        Me.LinkLabel29.Size = New System.Drawing.Size(57, 13)
        Me.LinkLabel29.TabIndex = 34
        Me.LinkLabel29.TabStop = True
        Me.LinkLabel29.Text = "K4D toJFL"
        '
        'LinkLabel30
        '
        Me.LinkLabel30.AutoSize = True
        Me.LinkLabel30.Location = New System.Drawing.Point(196, 390)
        Me.LinkLabel30.Name = "LinkLabel30"
        Me.LinkLabel30.Size = New System.Drawing.Size(105, 13)
        Me.LinkLabel30.TabIndex = 35
        Me.LinkLabel30.TabStop = True
        Me.LinkLabel30.Text = "Apply Surface Types"
        '
        'LinkLabel31
        '
        Me.LinkLabel31.AutoSize = True
        Me.LinkLabel31.Location = New System.Drawing.Point(329, 324)
        Me.LinkLabel31.Name = "LinkLabel31"
        Me.LinkLabel31.Size = New System.Drawing.Size(41, 13)
        Me.LinkLabel31.TabIndex = 36
        Me.LinkLabel31.TabStop = True
        Me.LinkLabel31.Text = "T4D fix"
        '
        'LinkLabel32
        '
        Me.LinkLabel32.AutoSize = True
        Me.LinkLabel32.Location = New System.Drawing.Point(75, 346)
        Me.LinkLabel32.Name = "LinkLabel32"
        Me.LinkLabel32.Size = New System.Drawing.Size(56, 13)
        Me.LinkLabel32.TabIndex = 37
        Me.LinkLabel32.TabStop = True
        Me.LinkLabel32.Text = "JSNtoXLS"
        '
        'LinkLabel33
        '
        Me.LinkLabel33.AutoSize = True
        Me.LinkLabel33.Location = New System.Drawing.Point(329, 346)
        Me.LinkLabel33.Name = "LinkLabel33"
        Me.LinkLabel33.Size = New System.Drawing.Size(57, 13)
        Me.LinkLabel33.TabIndex = 38
        Me.LinkLabel33.TabStop = True
        Me.LinkLabel33.Text = "Priberen CSV"
        '
        'LinkLabel34
        '
        Me.LinkLabel34.AutoSize = True
        Me.LinkLabel34.Location = New System.Drawing.Point(329, 368)
        Me.LinkLabel34.Name = "LinkLabel34"
        Me.LinkLabel34.Size = New System.Drawing.Size(80, 13)
        Me.LinkLabel34.TabIndex = 39
        Me.LinkLabel34.TabStop = True
        Me.LinkLabel34.Text = "Build Form CSS"
        '
        'LinkLabel35
        '
        Me.LinkLabel35.AutoSize = True
        Me.LinkLabel35.Location = New System.Drawing.Point(468, 302)
        Me.LinkLabel35.Name = "LinkLabel35"
        Me.LinkLabel35.Size = New System.Drawing.Size(34, 13)
        Me.LinkLabel35.TabIndex = 40
        Me.LinkLabel35.TabStop = True
        Me.LinkLabel35.Text = "Mk3d"
        '
        'LinkLabel36
        '
        Me.LinkLabel36.AutoSize = True
        Me.LinkLabel36.Location = New System.Drawing.Point(13, 368)
        Me.LinkLabel36.Name = "LinkLabel36"
        Me.LinkLabel36.Size = New System.Drawing.Size(160, 13)
        Me.LinkLabel36.TabIndex = 41
        Me.LinkLabel36.TabStop = True
        Me.LinkLabel36.Text = "Remove spaces JFL field names"
        '
        'LinkLabel37
        '
        Me.LinkLabel37.AutoSize = True
        Me.LinkLabel37.Location = New System.Drawing.Point(468, 324)
        Me.LinkLabel37.Name = "LinkLabel37"
        Me.LinkLabel37.Size = New System.Drawing.Size(77, 13)
        Me.LinkLabel37.TabIndex = 42
        Me.LinkLabel37.TabStop = True
        Me.LinkLabel37.Text = "BestFit Outliers"
        '
        'LinkLabel38
        '
        Me.LinkLabel38.AutoSize = True
        Me.LinkLabel38.Location = New System.Drawing.Point(468, 346)
        Me.LinkLabel38.Name = "LinkLabel38"
        Me.LinkLabel38.Size = New System.Drawing.Size(74, 13)
        Me.LinkLabel38.TabIndex = 43
        Me.LinkLabel38.TabStop = True
        Me.LinkLabel38.Text = "Remove fields"
        '
        'LinkLabel39
        '
        Me.LinkLabel39.AutoSize = True
        Me.LinkLabel39.Location = New System.Drawing.Point(470, 368)
        Me.LinkLabel39.Name = "LinkLabel39"
        Me.LinkLabel39.Size = New System.Drawing.Size(101, 13)
        Me.LinkLabel39.TabIndex = 44
        Me.LinkLabel39.TabStop = True
        Me.LinkLabel39.Text = "GenChainageMarks"
        '
        'LinkLabel40
        '
        Me.LinkLabel40.AutoSize = True
        Me.LinkLabel40.Location = New System.Drawing.Point(329, 390)
        Me.LinkLabel40.Name = "LinkLabel40"
        Me.LinkLabel40.Size = New System.Drawing.Size(130, 13)
        Me.LinkLabel40.TabIndex = 45
        Me.LinkLabel40.TabStop = True
        Me.LinkLabel40.Text = "RePos WelveNia Pots"
        '
        'LinkLabel41
        '
        Me.LinkLabel41.AutoSize = True
        Me.LinkLabel41.Location = New System.Drawing.Point(470, 390)
        Me.LinkLabel41.Name = "LinkLabel41"
        Me.LinkLabel41.Size = New System.Drawing.Size(84, 13)
        Me.LinkLabel41.TabIndex = 46
        Me.LinkLabel41.TabStop = True
        Me.LinkLabel41.Text = "Replace 0 JPGs"
        '
        'LinkLabel42
        '
        Me.LinkLabel42.AutoSize = True
        Me.LinkLabel42.Location = New System.Drawing.Point(16, 390)
        Me.LinkLabel42.Name = "LinkLabel42"
        Me.LinkLabel42.Size = New System.Drawing.Size(160, 13)
        Me.LinkLabel42.TabIndex = 47
        Me.LinkLabel42.TabStop = True
        Me.LinkLabel42.Text = "Remove spaces JFL field names"
        '
        'LinkLabel43
        '
        Me.LinkLabel43.AutoSize = True
        Me.LinkLabel43.Location = New System.Drawing.Point(564, 9)
        Me.LinkLabel43.Name = "LinkLabel43"
        Me.LinkLabel43.Size = New System.Drawing.Size(81, 13)
        Me.LinkLabel43.TabIndex = 48
        Me.LinkLabel43.TabStop = True
        Me.LinkLabel43.Text = "Copy ALL JPGs"
        '
        'LinkLabel44
        '
        Me.LinkLabel44.AutoSize = True
        Me.LinkLabel44.Location = New System.Drawing.Point(564, 32)
        Me.LinkLabel44.Name = "LinkLabel44"
        Me.LinkLabel44.Size = New System.Drawing.Size(116, 13)
        Me.LinkLabel44.TabIndex = 49
        Me.LinkLabel44.TabStop = True
        Me.LinkLabel44.Text = "CheckForMissing JPGs"
        '
        'LinkLabel45
        '
        Me.LinkLabel45.AutoSize = True
        Me.LinkLabel45.Location = New System.Drawing.Point(564, 58)
        Me.LinkLabel45.Name = "LinkLabel45"
        Me.LinkLabel45.Size = New System.Drawing.Size(116, 13)
        Me.LinkLabel45.TabIndex = 50
        Me.LinkLabel45.TabStop = True
        Me.LinkLabel45.Text = "CheckForMissing JPGs"
        '
        'LinkLabel46
        '
        Me.LinkLabel46.AutoSize = True
        Me.LinkLabel46.Location = New System.Drawing.Point(564, 83)
        Me.LinkLabel46.Name = "LinkLabel46"
        Me.LinkLabel46.Size = New System.Drawing.Size(78, 13)
        Me.LinkLabel46.TabIndex = 51
        Me.LinkLabel46.TabStop = True
        Me.LinkLabel46.Text = "CheckForEmail"
        '
        'LinkLabel47
        '
        Me.LinkLabel47.AutoSize = True
        Me.LinkLabel47.Location = New System.Drawing.Point(566, 106)
        Me.LinkLabel47.Name = "LinkLabel47"
        Me.LinkLabel47.Size = New System.Drawing.Size(96, 13)
        Me.LinkLabel47.TabIndex = 52
        Me.LinkLabel47.TabStop = True
        Me.LinkLabel47.Text = "WelveNia HLD"
        '
        'LinkLabel48
        '
        Me.LinkLabel48.AutoSize = True
        Me.LinkLabel48.Location = New System.Drawing.Point(566, 128)
        Me.LinkLabel48.Name = "LinkLabel48"
        Me.LinkLabel48.Size = New System.Drawing.Size(105, 13)
        Me.LinkLabel48.TabIndex = 53
        Me.LinkLabel48.TabStop = True
        Me.LinkLabel48.Text = "Extract HE Schemes"
        '
        'LinkLabel49
        '
        Me.LinkLabel49.AutoSize = True
        Me.LinkLabel49.Location = New System.Drawing.Point(564, 153)
        Me.LinkLabel49.Name = "LinkLabel49"
        Me.LinkLabel49.Size = New System.Drawing.Size(105, 13)
        Me.LinkLabel49.TabIndex = 54
        Me.LinkLabel49.TabStop = True
        Me.LinkLabel49.Text = "Extract HE Schemes"
        '
        'LinkLabel50
        '
        Me.LinkLabel50.AutoSize = True
        Me.LinkLabel50.Location = New System.Drawing.Point(566, 177)
        Me.LinkLabel50.Name = "LinkLabel50"
        Me.LinkLabel50.Size = New System.Drawing.Size(47, 13)
        Me.LinkLabel50.TabIndex = 55
        Me.LinkLabel50.TabStop = True
        Me.LinkLabel50.Text = "Calc Brg"
        '
        'LinkLabel51
        '
        Me.LinkLabel51.AutoSize = True
        Me.LinkLabel51.Location = New System.Drawing.Point(564, 200)
        Me.LinkLabel51.Name = "LinkLabel51"
        Me.LinkLabel51.Size = New System.Drawing.Size(60, 13)
        Me.LinkLabel51.TabIndex = 56
        Me.LinkLabel51.TabStop = True
        Me.LinkLabel51.Text = "HE Extents"
        '
        'LinkLabel52
        '
        Me.LinkLabel52.AutoSize = True
        Me.LinkLabel52.Location = New System.Drawing.Point(566, 226)
        Me.LinkLabel52.Name = "LinkLabel52"
        Me.LinkLabel52.Size = New System.Drawing.Size(125, 13)
        Me.LinkLabel52.TabIndex = 57
        Me.LinkLabel52.TabStop = True
        Me.LinkLabel52.Text = "Restore Backup Settings"
        '
        'LinkLabel53
        '
        Me.LinkLabel53.AutoSize = True
        Me.LinkLabel53.Location = New System.Drawing.Point(566, 251)
        Me.LinkLabel53.Name = "LinkLabel53"
        Me.LinkLabel53.Size = New System.Drawing.Size(157, 13)
        Me.LinkLabel53.TabIndex = 58
        Me.LinkLabel53.TabStop = True
        Me.LinkLabel53.Text = "Build Montly Background Tasks"
        '
        'LinkLabel54
        '
        Me.LinkLabel54.AutoSize = True
        Me.LinkLabel54.Location = New System.Drawing.Point(727, 9)
        Me.LinkLabel54.Name = "LinkLabel54"
        Me.LinkLabel54.Size = New System.Drawing.Size(108, 13)
        Me.LinkLabel54.TabIndex = 59
        Me.LinkLabel54.TabStop = True
        Me.LinkLabel54.Text = "Update Form Globally"
        '
        'LinkLabel55
        '
        Me.LinkLabel55.AutoSize = True
        Me.LinkLabel55.Location = New System.Drawing.Point(566, 299)
        Me.LinkLabel55.Name = "LinkLabel55"
        Me.LinkLabel55.Size = New System.Drawing.Size(142, 13)
        Me.LinkLabel55.TabIndex = 60
        Me.LinkLabel55.TabStop = True
        Me.LinkLabel55.Text = "Remove Possible Duplicates"
        '
        'LinkLabel56
        '
        Me.LinkLabel56.AutoSize = True
        Me.LinkLabel56.Location = New System.Drawing.Point(571, 353)
        Me.LinkLabel56.Name = "LinkLabel56"
        Me.LinkLabel56.Size = New System.Drawing.Size(100, 13)
        Me.LinkLabel56.TabIndex = 61
        Me.LinkLabel56.TabStop = True
        Me.LinkLabel56.Text = "Match ToStreetGaz"
        '
        'LinkLabel57
        '
        Me.LinkLabel57.AutoSize = True
        Me.LinkLabel57.Location = New System.Drawing.Point(567, 324)
        Me.LinkLabel57.Name = "LinkLabel57"
        Me.LinkLabel57.Size = New System.Drawing.Size(125, 13)
        Me.LinkLabel57.TabIndex = 62
        Me.LinkLabel57.TabStop = True
        Me.LinkLabel57.Text = "Merge Without Duplicate"
        '
        'LinkLabel58
        '
        Me.LinkLabel58.AutoSize = True
        Me.LinkLabel58.Location = New System.Drawing.Point(571, 390)
        Me.LinkLabel58.Name = "LinkLabel58"
        Me.LinkLabel58.Size = New System.Drawing.Size(120, 13)
        Me.LinkLabel58.TabIndex = 63
        Me.LinkLabel58.TabStop = True
        Me.LinkLabel58.Text = "Generate Random Data"
        '
        'LinkLabel59
        '
        Me.LinkLabel59.AutoSize = True
        Me.LinkLabel59.Location = New System.Drawing.Point(698, 324)
        Me.LinkLabel59.Name = "LinkLabel59"
        Me.LinkLabel59.Size = New System.Drawing.Size(125, 13)
        Me.LinkLabel59.TabIndex = 64
        Me.LinkLabel59.TabStop = True
        Me.LinkLabel59.Text = "Merge Without Duplicate"
        '
        'LinkLabel60
        '
        Me.LinkLabel60.AutoSize = True
        Me.LinkLabel60.Location = New System.Drawing.Point(698, 353)
        Me.LinkLabel60.Name = "LinkLabel60"
        Me.LinkLabel60.Size = New System.Drawing.Size(84, 13)
        Me.LinkLabel60.TabIndex = 65
        Me.LinkLabel60.TabStop = True
        Me.LinkLabel60.Text = "Tidy Inspections"
        '
        'LinkLabel61
        '
        Me.LinkLabel61.AutoSize = True
        Me.LinkLabel61.Location = New System.Drawing.Point(727, 32)
        Me.LinkLabel61.Name = "LinkLabel61"
        Me.LinkLabel61.Size = New System.Drawing.Size(104, 13)
        Me.LinkLabel61.TabIndex = 66
        Me.LinkLabel61.TabStop = True
        Me.LinkLabel61.Text = "Update Missing Files"
        '
        'LinkLabel62
        '
        Me.LinkLabel62.AutoSize = True
        Me.LinkLabel62.Location = New System.Drawing.Point(726, 58)
        Me.LinkLabel62.Name = "LinkLabel62"
        Me.LinkLabel62.Size = New System.Drawing.Size(134, 13)
        Me.LinkLabel62.TabIndex = 67
        Me.LinkLabel62.TabStop = True
        Me.LinkLabel62.Text = "Update Connection Strings"
        '
        'LinkLabel63
        '
        Me.LinkLabel63.AutoSize = True
        Me.LinkLabel63.Location = New System.Drawing.Point(727, 83)
        Me.LinkLabel63.Name = "LinkLabel63"
        Me.LinkLabel63.Size = New System.Drawing.Size(80, 13)
        Me.LinkLabel63.TabIndex = 68
        Me.LinkLabel63.TabStop = True
        Me.LinkLabel63.Text = "Transfer daldarix"
        '
        'LinkLabel64
        '
        Me.LinkLabel64.AutoSize = True
        Me.LinkLabel64.Location = New System.Drawing.Point(726, 106)
        Me.LinkLabel64.Name = "LinkLabel64"
        Me.LinkLabel64.Size = New System.Drawing.Size(71, 13)
        Me.LinkLabel64.TabIndex = 69
        Me.LinkLabel64.TabStop = True
        Me.LinkLabel64.Text = "Strip Network"
        '
        'LinkLabel65
        '
        Me.LinkLabel65.AutoSize = True
        Me.LinkLabel65.Location = New System.Drawing.Point(726, 128)
        Me.LinkLabel65.Name = "LinkLabel65"
        Me.LinkLabel65.Size = New System.Drawing.Size(83, 13)
        Me.LinkLabel65.TabIndex = 70
        Me.LinkLabel65.TabStop = True
        Me.LinkLabel65.Text = "Clean WebData"
        '
        'LinkLabel66
        '
        Me.LinkLabel66.AutoSize = True
        Me.LinkLabel66.Location = New System.Drawing.Point(815, 128)
        Me.LinkLabel66.Name = "LinkLabel66"
        Me.LinkLabel66.Size = New System.Drawing.Size(107, 13)
        Me.LinkLabel66.TabIndex = 71
        Me.LinkLabel66.TabStop = True
        Me.LinkLabel66.Text = "Clean MasterConsole"
        '
        'LinkLabel67
        '
        Me.LinkLabel67.AutoSize = True
        Me.LinkLabel67.Location = New System.Drawing.Point(727, 153)
        Me.LinkLabel67.Name = "LinkLabel67"
        Me.LinkLabel67.Size = New System.Drawing.Size(96, 13)
        Me.LinkLabel67.TabIndex = 72
        Me.LinkLabel67.TabStop = True
        Me.LinkLabel67.Text = "Fix OVIS21 LatLng"
        '
        'LinkLabel68
        '
        Me.LinkLabel68.AutoSize = True
        Me.LinkLabel68.Location = New System.Drawing.Point(727, 177)
        Me.LinkLabel68.Name = "LinkLabel68"
        Me.LinkLabel68.Size = New System.Drawing.Size(70, 13)
        Me.LinkLabel68.TabIndex = 73
        Me.LinkLabel68.TabStop = True
        Me.LinkLabel68.Text = "Grab Reports"
        '
        'LinkLabel69
        '
        Me.LinkLabel69.AutoSize = True
        Me.LinkLabel69.Location = New System.Drawing.Point(727, 200)
        Me.LinkLabel69.Name = "LinkLabel69"
        Me.LinkLabel69.Size = New System.Drawing.Size(114, 13)
        Me.LinkLabel69.TabIndex = 74
        Me.LinkLabel69.TabStop = True
        Me.LinkLabel69.Text = "Prepare TreeZone JFL"
        '
        'LinkLabel70
        '
        Me.LinkLabel70.AutoSize = True
        Me.LinkLabel70.Location = New System.Drawing.Point(727, 226)
        Me.LinkLabel70.Name = "LinkLabel70"
        Me.LinkLabel70.Size = New System.Drawing.Size(119, 13)
        Me.LinkLabel70.TabIndex = 75
        Me.LinkLabel70.TabStop = True
        Me.LinkLabel70.Text = "Merge Tree Inspections"
        '
        'LinkLabel71
        '
        Me.LinkLabel71.AutoSize = True
        Me.LinkLabel71.Location = New System.Drawing.Point(729, 251)
        Me.LinkLabel71.Name = "LinkLabel71"
        Me.LinkLabel71.Size = New System.Drawing.Size(150, 13)
        Me.LinkLabel71.TabIndex = 76
        Me.LinkLabel71.TabStop = True
        Me.LinkLabel71.Text = "Merge Tree Inspections Wych"
        '
        'LinkLabel72
        '
        Me.LinkLabel72.AutoSize = True
        Me.LinkLabel72.Location = New System.Drawing.Point(729, 275)
        Me.LinkLabel72.Name = "LinkLabel72"
        Me.LinkLabel72.Size = New System.Drawing.Size(107, 13)
        Me.LinkLabel72.TabIndex = 77
        Me.LinkLabel72.TabStop = True
        Me.LinkLabel72.Text = "Spacial PreLoadFilter"
        '
        'frmExtras
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 430)
        Me.Controls.Add(Me.LinkLabel72)
        Me.Controls.Add(Me.LinkLabel71)
        Me.Controls.Add(Me.LinkLabel70)
        Me.Controls.Add(Me.LinkLabel69)
        Me.Controls.Add(Me.LinkLabel68)
        Me.Controls.Add(Me.LinkLabel67)
        Me.Controls.Add(Me.LinkLabel66)
        Me.Controls.Add(Me.LinkLabel65)
        Me.Controls.Add(Me.LinkLabel64)
        Me.Controls.Add(Me.LinkLabel63)
        Me.Controls.Add(Me.LinkLabel62)
        Me.Controls.Add(Me.LinkLabel61)
        Me.Controls.Add(Me.LinkLabel60)
        Me.Controls.Add(Me.LinkLabel59)
        Me.Controls.Add(Me.LinkLabel58)
        Me.Controls.Add(Me.LinkLabel57)
        Me.Controls.Add(Me.LinkLabel56)
        Me.Controls.Add(Me.LinkLabel55)
        Me.Controls.Add(Me.LinkLabel54)
        Me.Controls.Add(Me.LinkLabel53)
        Me.Controls.Add(Me.LinkLabel52)
        Me.Controls.Add(Me.LinkLabel51)
        Me.Controls.Add(Me.LinkLabel50)
        Me.Controls.Add(Me.LinkLabel49)
        Me.Controls.Add(Me.LinkLabel48)
        Me.Controls.Add(Me.LinkLabel47)
        Me.Controls.Add(Me.LinkLabel46)
        Me.Controls.Add(Me.LinkLabel45)
        Me.Controls.Add(Me.LinkLabel44)
        Me.Controls.Add(Me.LinkLabel43)
        Me.Controls.Add(Me.LinkLabel42)
        Me.Controls.Add(Me.LinkLabel41)
        Me.Controls.Add(Me.LinkLabel40)
        Me.Controls.Add(Me.LinkLabel39)
        Me.Controls.Add(Me.LinkLabel38)
        Me.Controls.Add(Me.LinkLabel37)
        Me.Controls.Add(Me.LinkLabel36)
        Me.Controls.Add(Me.LinkLabel35)
        Me.Controls.Add(Me.LinkLabel34)
        Me.Controls.Add(Me.LinkLabel33)
        Me.Controls.Add(Me.LinkLabel32)
        Me.Controls.Add(Me.LinkLabel31)
        Me.Controls.Add(Me.LinkLabel30)
        Me.Controls.Add(Me.LinkLabel29)
        Me.Controls.Add(Me.LinkLabel28)
        Me.Controls.Add(Me.LinkLabel27)
        Me.Controls.Add(Me.LinkLabel26)
        Me.Controls.Add(Me.LinkLabel25)
        Me.Controls.Add(Me.LinkLabel24)
        Me.Controls.Add(Me.LinkLabel23)
        Me.Controls.Add(Me.LinkLabel22)
        Me.Controls.Add(Me.LinkLabel21)
        Me.Controls.Add(Me.LinkLabel20)
        Me.Controls.Add(Me.LinkLabel19)
        Me.Controls.Add(Me.LinkLabel18)
        Me.Controls.Add(Me.LinkLabel17)
        Me.Controls.Add(Me.LinkLabel16)
        Me.Controls.Add(Me.LinkLabel15)
        Me.Controls.Add(Me.LinkLabel14)
        Me.Controls.Add(Me.txtMultiple)
        Me.Controls.Add(Me.txtSingle)
        Me.Controls.Add(Me.LinkLabel13)
        Me.Controls.Add(Me.LinkLabel12)
        Me.Controls.Add(Me.LinkLabel11)
        Me.Controls.Add(Me.LinkLabel10)
        Me.Controls.Add(Me.LinkLabel9)
        Me.Controls.Add(Me.LinkLabel8)
        Me.Controls.Add(Me.LinkLabel7)
        Me.Controls.Add(Me.LinkLabel6)
        Me.Controls.Add(Me.lnkManualWMS)
        Me.Controls.Add(Me.lnkBuildArchive)
        Me.Controls.Add(Me.LinkLabel5)
        Me.Controls.Add(Me.LinkLabel4)
        Me.Controls.Add(Me.LinkLabel3)
        Me.Controls.Add(Me.LinkLabel2)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.lblGullyHistory)
        Me.Controls.Add(Me.lnkESBHistory)
        Me.Name = "frmExtras"
        Me.Text = "frmExtras"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
