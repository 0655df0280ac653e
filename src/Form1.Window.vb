Imports System
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Delegate of the work queued on the UI thread with BeginInvoke (Button6_Click).
    Delegate Sub WorkerAction()

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Label_titre_programme = New System.Windows.Forms.Label()
        Me.Button_run = New System.Windows.Forms.Button()
        Me.Button_afficher_la_notice = New System.Windows.Forms.Button()
        Me.TextBox_text_log_AhAh = New System.Windows.Forms.TextBox()
        Me.Button_credits = New System.Windows.Forms.Button()
        Me.RadioButton_En = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Fr = New System.Windows.Forms.RadioButton()
        Me.GroupBox_lang = New System.Windows.Forms.GroupBox()
        Me.Button_Load_parameters = New System.Windows.Forms.Button()
        Me.Button_Save = New System.Windows.Forms.Button()
        Me.RadioButton_kmh = New System.Windows.Forms.RadioButton()
        Me.RadioButton_mih = New System.Windows.Forms.RadioButton()
        Me.GroupBox1_speed_unit = New System.Windows.Forms.GroupBox()
        Me.Label_Estimated_calculation_time = New System.Windows.Forms.Label()
        Me.TextBox_Estimated_Calculation_Time = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabPage_Log = New System.Windows.Forms.TabPage()
        Me.tabPage_Files = New System.Windows.Forms.TabPage()
        Me.TabPage_Scenarios = New System.Windows.Forms.TabPage()
        Me.TabPage_Vehicles = New System.Windows.Forms.TabPage()
        Me.TabPage_Link_Categories = New System.Windows.Forms.TabPage()
        Me.TabPage_Calculation = New System.Windows.Forms.TabPage()
        Me.TabPage_Curves = New System.Windows.Forms.TabPage()
        Me.TabPage_Miscellaneous = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label_version = New System.Windows.Forms.Label()
        Me.GroupBox_lang.SuspendLayout()
        Me.GroupBox1_speed_unit.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabPage_Log.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label_titre_programme
        '
        Me.Label_titre_programme.AutoSize = True
        Me.Label_titre_programme.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_titre_programme.Location = New System.Drawing.Point(4, 10)
        Me.Label_titre_programme.Name = "Label_titre_programme"
        Me.Label_titre_programme.Size = New System.Drawing.Size(135, 15)
        Me.Label_titre_programme.TabIndex = 6
        Me.Label_titre_programme.Text = "Assignment Calculation"
        '
        'Button_run
        '
        Me.Button_run.BackColor = System.Drawing.Color.LightSalmon
        Me.Button_run.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button_run.Location = New System.Drawing.Point(7, premiere_ligne_du_sub_tab_sub_class)
        Me.Button_run.Name = "Button_run"
        Me.Button_run.Size = New System.Drawing.Size(122, 33)
        Me.Button_run.TabIndex = 11
        Me.Button_run.Text = "Run"
        Me.Button_run.UseVisualStyleBackColor = False
        '
        'Button_afficher_la_notice
        '
        Me.Button_afficher_la_notice.BackColor = System.Drawing.Color.Gainsboro
        Me.Button_afficher_la_notice.Location = New System.Drawing.Point(7, 619)
        Me.Button_afficher_la_notice.Name = "Button_afficher_la_notice"
        Me.Button_afficher_la_notice.Size = New System.Drawing.Size(122, 32)
        Me.Button_afficher_la_notice.TabIndex = 12
        Me.Button_afficher_la_notice.Text = "Users Manual"
        Me.Button_afficher_la_notice.UseVisualStyleBackColor = False
        '
        'TextBox_text_log_AhAh
        '
        Me.TextBox_text_log_AhAh.AcceptsReturn = True
        Me.TextBox_text_log_AhAh.AcceptsTab = True
        Me.TextBox_text_log_AhAh.AllowDrop = True
        Me.TextBox_text_log_AhAh.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TextBox_text_log_AhAh.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox_text_log_AhAh.Location = New System.Drawing.Point(6, 6)
        Me.TextBox_text_log_AhAh.Multiline = True
        Me.TextBox_text_log_AhAh.Name = "TextBox_text_log_AhAh"
        Me.TextBox_text_log_AhAh.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox_text_log_AhAh.Size = New System.Drawing.Size(757, 685)
        Me.TextBox_text_log_AhAh.TabIndex = 13
        '
        'Button_credits
        '
        Me.Button_credits.BackColor = System.Drawing.Color.Transparent
        Me.Button_credits.FlatAppearance.BorderSize = 0
        Me.Button_credits.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_credits.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button_credits.Location = New System.Drawing.Point(7, 704)
        Me.Button_credits.Name = "Button_credits"
        Me.Button_credits.Size = New System.Drawing.Size(122, 32)
        Me.Button_credits.TabIndex = 15
        Me.Button_credits.Text = "Credits"
        Me.Button_credits.UseVisualStyleBackColor = False
        '
        'RadioButton_En
        '
        Me.RadioButton_En.AutoSize = True
        Me.RadioButton_En.Location = New System.Drawing.Point(7, 19)
        Me.RadioButton_En.Name = "RadioButton_En"
        Me.RadioButton_En.Size = New System.Drawing.Size(38, 17)
        Me.RadioButton_En.TabIndex = 22
        Me.RadioButton_En.Text = "En"
        Me.RadioButton_En.UseVisualStyleBackColor = True
        '
        'RadioButton_Fr
        '
        Me.RadioButton_Fr.AutoSize = True
        Me.RadioButton_Fr.Location = New System.Drawing.Point(7, 42)
        Me.RadioButton_Fr.Name = "RadioButton_Fr"
        Me.RadioButton_Fr.Size = New System.Drawing.Size(34, 17)
        Me.RadioButton_Fr.TabIndex = 23
        Me.RadioButton_Fr.Text = "Fr"
        Me.RadioButton_Fr.UseVisualStyleBackColor = True
        '
        'GroupBox_lang
        '
        Me.GroupBox_lang.Controls.Add(Me.RadioButton_En)
        Me.GroupBox_lang.Controls.Add(Me.RadioButton_Fr)
        Me.GroupBox_lang.Location = New System.Drawing.Point(8, 437)
        Me.GroupBox_lang.Name = "GroupBox_lang"
        Me.GroupBox_lang.Size = New System.Drawing.Size(122, 100)
        Me.GroupBox_lang.TabIndex = 24
        Me.GroupBox_lang.TabStop = False
        Me.GroupBox_lang.Text = "Lang"
        '
        'Button_Load_parameters
        '
        Me.Button_Load_parameters.BackColor = System.Drawing.Color.LightBlue
        Me.Button_Load_parameters.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button_Load_parameters.Location = New System.Drawing.Point(7, 63)
        Me.Button_Load_parameters.Name = "Button_Load_parameters"
        Me.Button_Load_parameters.Size = New System.Drawing.Size(122, 56)
        Me.Button_Load_parameters.TabIndex = 33
        Me.Button_Load_parameters.Text = "Load parameters (""parameters.csv"" file)"
        Me.Button_Load_parameters.UseVisualStyleBackColor = False
        '
        'Button_Save
        '
        Me.Button_Save.BackColor = System.Drawing.Color.LightGray
        Me.Button_Save.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button_Save.Location = New System.Drawing.Point(7, 134)
        Me.Button_Save.Name = "Button_Save"
        Me.Button_Save.Size = New System.Drawing.Size(122, 33)
        Me.Button_Save.TabIndex = 26
        Me.Button_Save.Text = "Save parameters"
        Me.Button_Save.UseVisualStyleBackColor = False
        '
        'RadioButton_kmh
        '
        Me.RadioButton_kmh.AutoSize = True
        Me.RadioButton_kmh.Location = New System.Drawing.Point(6, 42)
        Me.RadioButton_kmh.Name = "RadioButton_kmh"
        Me.RadioButton_kmh.Size = New System.Drawing.Size(50, 17)
        Me.RadioButton_kmh.TabIndex = 1
        Me.RadioButton_kmh.Text = "km/h"
        Me.RadioButton_kmh.UseVisualStyleBackColor = True
        '
        'RadioButton_mih
        '
        Me.RadioButton_mih.AutoSize = True
        Me.RadioButton_mih.Location = New System.Drawing.Point(6, 19)
        Me.RadioButton_mih.Name = "RadioButton_mih"
        Me.RadioButton_mih.Size = New System.Drawing.Size(46, 17)
        Me.RadioButton_mih.TabIndex = 0
        Me.RadioButton_mih.Text = "mi/h"
        Me.RadioButton_mih.UseVisualStyleBackColor = True
        '
        'GroupBox1_speed_unit
        '
        Me.GroupBox1_speed_unit.Controls.Add(Me.RadioButton_kmh)
        Me.GroupBox1_speed_unit.Controls.Add(Me.RadioButton_mih)
        Me.GroupBox1_speed_unit.Location = New System.Drawing.Point(8, 331)
        Me.GroupBox1_speed_unit.Name = "GroupBox1_speed_unit"
        Me.GroupBox1_speed_unit.Size = New System.Drawing.Size(122, 76)
        Me.GroupBox1_speed_unit.TabIndex = 28
        Me.GroupBox1_speed_unit.TabStop = False
        Me.GroupBox1_speed_unit.Text = "Speed Unit"
        '
        'Label_Estimated_calculation_time
        '
        Me.Label_Estimated_calculation_time.AutoSize = True
        Me.Label_Estimated_calculation_time.Location = New System.Drawing.Point(5, 235)
        Me.Label_Estimated_calculation_time.Name = "Label_Estimated_calculation_time"
        Me.Label_Estimated_calculation_time.Size = New System.Drawing.Size(134, 13)
        Me.Label_Estimated_calculation_time.TabIndex = 29
        Me.Label_Estimated_calculation_time.Text = "Estimated Calculation Time"
        '
        'TextBox_Estimated_Calculation_Time
        '
        Me.TextBox_Estimated_Calculation_Time.Location = New System.Drawing.Point(7, 251)
        Me.TextBox_Estimated_Calculation_Time.Name = "TextBox_Estimated_Calculation_Time"
        Me.TextBox_Estimated_Calculation_Time.Size = New System.Drawing.Size(122, 20)
        Me.TextBox_Estimated_Calculation_Time.TabIndex = 31
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.tabPage_Log)
        Me.TabControl1.Controls.Add(Me.tabPage_Files)
        Me.TabControl1.Controls.Add(Me.TabPage_Scenarios)
        Me.TabControl1.Controls.Add(Me.TabPage_Vehicles)
        Me.TabControl1.Controls.Add(Me.TabPage_Link_Categories)
        Me.TabControl1.Controls.Add(Me.TabPage_Calculation)
        Me.TabControl1.Controls.Add(Me.TabPage_Curves)
        Me.TabControl1.Controls.Add(Me.TabPage_Miscellaneous)
        Me.TabControl1.Location = New System.Drawing.Point(145, 13)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(777, 723)
        Me.TabControl1.TabIndex = 32
        '
        'tabPage_Log
        '
        Me.tabPage_Log.Controls.Add(Me.TextBox_text_log_AhAh)
        Me.tabPage_Log.Location = New System.Drawing.Point(4, 22)
        Me.tabPage_Log.Name = "tabPage_Log"
        Me.tabPage_Log.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPage_Log.Size = New System.Drawing.Size(769, 697)
        Me.tabPage_Log.TabIndex = 0
        Me.tabPage_Log.Text = "Log"
        Me.tabPage_Log.UseVisualStyleBackColor = True
        '
        'tabPage_Files
        '
        Me.tabPage_Files.Location = New System.Drawing.Point(4, 22)
        Me.tabPage_Files.Name = "tabPage_Files"
        Me.tabPage_Files.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPage_Files.Size = New System.Drawing.Size(769, 697)
        Me.tabPage_Files.TabIndex = 1
        Me.tabPage_Files.Text = "Files"
        Me.tabPage_Files.UseVisualStyleBackColor = True
        '
        'TabPage_Scenarios
        '
        Me.TabPage_Scenarios.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Scenarios.Name = "TabPage_Scenarios"
        Me.TabPage_Scenarios.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Scenarios.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Scenarios.TabIndex = 2
        Me.TabPage_Scenarios.Text = "Scenarios"
        Me.TabPage_Scenarios.UseVisualStyleBackColor = True
        '
        'TabPage_Vehicles
        '
        Me.TabPage_Vehicles.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Vehicles.Name = "TabPage_Vehicles"
        Me.TabPage_Vehicles.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Vehicles.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Vehicles.TabIndex = 3
        Me.TabPage_Vehicles.Text = "Vehicles"
        Me.TabPage_Vehicles.UseVisualStyleBackColor = True
        '
        'TabPage_Link_Categories
        '
        Me.TabPage_Link_Categories.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Link_Categories.Name = "TabPage_Link_Categories"
        Me.TabPage_Link_Categories.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Link_Categories.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Link_Categories.TabIndex = 4
        Me.TabPage_Link_Categories.Text = "Links Categories"
        Me.TabPage_Link_Categories.UseVisualStyleBackColor = True
        '
        'TabPage_Calculation
        '
        Me.TabPage_Calculation.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Calculation.Name = "TabPage_Calculation"
        Me.TabPage_Calculation.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Calculation.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Calculation.TabIndex = 5
        Me.TabPage_Calculation.Text = "Calculation"
        Me.TabPage_Calculation.UseVisualStyleBackColor = True
        '
        'TabPage_Curves
        '
        Me.TabPage_Curves.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Curves.Name = "TabPage_Curves"
        Me.TabPage_Curves.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Curves.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Curves.TabIndex = 5
        Me.TabPage_Curves.Text = "Curves"
        Me.TabPage_Curves.UseVisualStyleBackColor = True
        '
        'TabPage_Miscellaneous
        '
        Me.TabPage_Miscellaneous.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Miscellaneous.Name = "TabPage_Miscellaneous"
        Me.TabPage_Miscellaneous.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Miscellaneous.Size = New System.Drawing.Size(769, 697)
        Me.TabPage_Miscellaneous.TabIndex = 6
        Me.TabPage_Miscellaneous.Text = "Miscellaneous"
        Me.TabPage_Miscellaneous.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label1.Location = New System.Drawing.Point(32, 582)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 15)
        Me.Label1.TabIndex = 34
        Me.Label1.Text = "assign-tool.example"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label_version
        '
        Me.Label_version.AutoSize = True
        Me.Label_version.Location = New System.Drawing.Point(5, 35)
        Me.Label_version.Name = "Label_version"
        Me.Label_version.Size = New System.Drawing.Size(72, 13)
        Me.Label_version.TabIndex = 35
        Me.Label_version.Text = "Version 1.404"
        '
        'Form1
        '
        Me.AllowDrop = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(934, 767)
        Me.Controls.Add(Me.Label_version)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button_Load_parameters)
        Me.Controls.Add(Me.Button_Save)
        Me.Controls.Add(Me.TextBox_Estimated_Calculation_Time)
        Me.Controls.Add(Me.Label_Estimated_calculation_time)
        Me.Controls.Add(Me.GroupBox1_speed_unit)
        Me.Controls.Add(Me.GroupBox_lang)
        Me.Controls.Add(Me.Label_titre_programme)
        Me.Controls.Add(Me.Button_run)
        Me.Controls.Add(Me.Button_credits)
        Me.Controls.Add(Me.Button_afficher_la_notice)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Portable Q-Traf"
        Me.GroupBox_lang.ResumeLayout(False)
        Me.GroupBox_lang.PerformLayout()
        Me.GroupBox1_speed_unit.ResumeLayout(False)
        Me.GroupBox1_speed_unit.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tabPage_Log.ResumeLayout(False)
        Me.tabPage_Log.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' Runs once, on the first Shown event, after the window is on screen. It builds one scrolling
    ''' panel per parameter tab, runs initialisation, then clears the parameters array.
    ''' </summary>
    Private Sub Form62_Load(sender As Object, e As EventArgs) Handles Me.Shown

        Dim resizer_panel_str_zone As New System.Windows.Forms.Panel
        resizer_panel_str_zone.Dock = DockStyle.Left
        resizer_panel_str_zone.Width = 0
        ' AutoScroll with Dock Fill lets each tab page scroll when its generated controls are
        ' taller or wider than the page.
        dynamicPanel_Parameters_Files_1 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Files_1.AutoScroll = True
        dynamicPanel_Parameters_Files_1.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Files_1.Visible = True
        dynamicPanel_Parameters_Scenarios_2 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Scenarios_2.AutoScroll = True
        dynamicPanel_Parameters_Scenarios_2.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Scenarios_2.Visible = True
        dynamicPanel_Parameters_Vehicles_3 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Vehicles_3.AutoScroll = True
        dynamicPanel_Parameters_Vehicles_3.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Vehicles_3.Visible = True
        dynamicPanel_Parameters_Link_Categories_4 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Link_Categories_4.AutoScroll = True
        dynamicPanel_Parameters_Link_Categories_4.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Link_Categories_4.Visible = True
        dynamicPanel_Parameters_Calculation_5 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Calculation_5.AutoScroll = True
        dynamicPanel_Parameters_Calculation_5.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Calculation_5.Visible = True
        dynamicPanel_Curves_6 = New System.Windows.Forms.Panel
        dynamicPanel_Curves_6.AutoScroll = True
        dynamicPanel_Curves_6.Dock = DockStyle.Fill
        dynamicPanel_Curves_6.Visible = True
        dynamicPanel_Parameters_Miscellaneous_7 = New System.Windows.Forms.Panel
        dynamicPanel_Parameters_Miscellaneous_7.AutoScroll = True
        dynamicPanel_Parameters_Miscellaneous_7.Dock = DockStyle.Fill
        dynamicPanel_Parameters_Miscellaneous_7.Visible = True

        ' Add Tab page sub_class to the tab_sub_char
        TabPage_Miscellaneous.Controls.Add(dynamicPanel_Parameters_Miscellaneous_7)
        ' Each of the seven parameter tab pages gets one of the panels built above. With Dock
        ' Fill, that panel takes up the page's whole client area and scrolls on its own.
        TabPage_Curves.Controls.Add(dynamicPanel_Curves_6)
        TabPage_Calculation.Controls.Add(dynamicPanel_Parameters_Calculation_5)
        TabPage_Link_Categories.Controls.Add(dynamicPanel_Parameters_Link_Categories_4)
        TabPage_Vehicles.Controls.Add(dynamicPanel_Parameters_Vehicles_3)
        TabPage_Scenarios.Controls.Add(dynamicPanel_Parameters_Scenarios_2)
        tabPage_Files.Controls.Add(dynamicPanel_Parameters_Files_1)
        ' The log box is already on tabPage_Log from InitializeComponent. Adding it to the same
        ' page again leaves it there.
        tabPage_Log.Controls.Add(TextBox_text_log_AhAh)   ' Déplace le texbox_log dans le first tabpage

        ' Location (0, 0) replaces the (6, 6) offset set in InitializeComponent. The four-side
        ' anchor set there still makes the box grow and shrink with the page.
        TextBox_text_log_AhAh.Location = New Point(0, 0)
        TextBox_text_log_AhAh.Visible = True

        ' This replaces the designer's fixed label text with version_du_programme_as_str before
        ' initialisation runs.
        Label_version.Text = version_du_programme_as_str

        ' Both flags start False, so Run is refused until a folder is selected and parameters are
        ' loaded. parameters_checked_and_ok_bool is not touched here.
        parameter_folder_is_selected_bool = False
        parameters_loaded_bool = False

        ' application startup path and directory
        folder_de_l_application_et_folder_root = Application.StartupPath
        ' Relative file paths used later resolve against the application folder, whatever folder
        ' the program was launched from.
        Directory.SetCurrentDirectory(folder_de_l_application_et_folder_root)  ' Set current directory to the application path

        ' The ReDim below reads nbre_de_lignes_du_file_parameter and
        ' nbre_de_colonnes_du_file_parameter only after these two calls, so any value they set
        ' there decides the array size.
        Prog_0_Mise_en_forme_des_tabs()
        ' Calls the sub-part 0 of 15 of Init program
        Programme_Part_0_de_7_init()

        ' The label is set a second time so it shows the value version_du_programme_as_str holds
        ' once Programme_Part_0_de_7_init has run.
        Label_version.Text = version_du_programme_as_str

        ' ReDim without Preserve discards any earlier contents. Row 0 and column 0 are never
        ' cleared by the loop below.
        ReDim var_array_parameters_string(nbre_de_lignes_du_file_parameter, nbre_de_colonnes_du_file_parameter)
        ' Both loops run from 1 up to and including the ReDim upper bounds. For example, 50 rows
        ' and 10 columns give 500 cells set to "".
        For row_i = 1 To nbre_de_lignes_du_file_parameter
            For col_j = 1 To nbre_de_colonnes_du_file_parameter
                ' String elements start as Nothing. Filling them with "" lets later string
                ' handling of rows 1..nbre_de_lignes_du_file_parameter avoid Nothing.
                var_array_parameters_string(row_i, col_j) = ""
            Next col_j
        Next row_i

        ' This is called last, when every cell from (1, 1) upward holds an empty string rather
        ' than Nothing.
        Affichage_des_cases()

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button_afficher_la_notice.Click
        ' The button only reports that the manual is missing. It opens nothing.
        MessageBox.Show("Users manual not found")
    End Sub

    ''' <summary>
    ''' A run goes in this order: store the run number, write parameters.csv, load networks and
    ''' centroids, calculate each scenario, write all results, log the timings, save the log file,
    ''' then show a message.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button_run.Click

        ' A run needs all three flags. If no folder is selected, only that warning is shown.
        ' Otherwise the load warning and the check warning can both appear.
        If parameter_folder_is_selected_bool = False Or parameters_loaded_bool = False Or parameters_checked_and_ok_bool = False Then
            'If the prog resource path is empty a warning is displayed

            If parameter_folder_is_selected_bool = False Then
                Proc_warning_non_critical_without_termination("Select a parameters file before")
            End If

            If parameter_folder_is_selected_bool = True Then
                If parameters_loaded_bool = False Then
                    Proc_warning_non_critical_without_termination("(Re)Load parameters before")
                End If

                If parameters_checked_and_ok_bool = False Then
                    Proc_warning_non_critical_without_termination("Not all parameters are OK. Please check.")
                End If

            End If


        Else
            ' The run number is put into the parameters array first, so the array saved by the
            ' next call already holds it.
            Save_run_number_dans_le_tableau_parametres()
            ' Saves in array and in parameters.csv file_content_parameter
            Procedure_d_enregistrement_du_fichier_parameters()
            ' Calls the Sub-part 6 of 15 of Init program (loading the networks)
            Programme_Part_6_de_7_charge_reseaux_et_centroides()

            'Display only Log tab page in foreground
            TabControl1.SelectedTab = TabControl1.TabPages("tabPage_Log")

            TextBox_text_log_AhAh.Visible = True

            ' BeginInvoke only queues this on the UI thread. It executes once this click handler
            ' has returned, so the caret moves to the end of the log after the whole run, not
            ' before the calculations.
            BeginInvoke(New WorkerAction(
            Sub()
                ' SelectionLength is cleared before SelectionStart moves, so no text stays
                ' selected when the caret goes to the end of the log.
                TextBox_text_log_AhAh.SelectionLength = 0
                TextBox_text_log_AhAh.SelectionStart = TextBox_text_log_AhAh.Text.Length
            End Sub))

            ' DateAndTime.Timer gives seconds since midnight as a Double, so the differences below
            ' are in seconds.
            la_date_epoch_4_debut_des_calculs = DateAndTime.Timer
            ' 4= date de la fin de la  préparation des données et debut des calculs

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "ASSIGNMENT CALCULATIONS")
            ' These settings are logged once per run, before the scenario loop, so one header
            ' covers every scenario.
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Time (sec) ponderation / dist (m) in generalised cost travel : " & coeff_tps_pour_cout_generalise_trajet)
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of iterations (1..200) : " & Nbre_d_iterations_max & " iteration(s)")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Power of each iteration weight : " & power_weight_of_i)

            ' Long loop for the calculations * nb de scénarios
            For scenario_i = 1 To nbre_de_scenarios
                ' Calls the Sub-part 1 of 1 of Calculations program (Calculation of Assignment for each scenario))
                Programme_part_7_de_7_charge_les_matrices_and_run()
            Next scenario_i
            ' End of long loop for calculations

            la_date_epoch_5_fin_des_calculs = DateAndTime.Timer

            ' Calls the Sub-part 2 of 15 of Calculations program (writing, geojson files and svg)
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
            ' This runs after the loop has calculated every scenario. The For loop leaves
            ' scenario_i at nbre_de_scenarios + 1, and any code that reads scenario_i without
            ' setting it sees that value.
            Cree_tous_les_resultats()
            ' This one reading closes both the results phase and the total execution time.
            la_date_epoch_6_fin_creation_fichiers_qgis = DateAndTime.Timer

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            ' The total is (epoch 6 - epoch 4) + (epoch 3 - epoch 1), which leaves out the gap
            ' between the end of data preparation and the start of calculations. Example: 1 = 100,
            ' 3 = 130, 4 = 500, 6 = 620 gives 120 + 30 = 150 s, not 520 s. Math.Round rounds
            ' halves to even, so 2.5 s shows as 2.
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Total execution time (" & nbre_de_scenarios & " scenario(s)) : " & Math.Round(Secondes_ecoulees(la_date_epoch_4_debut_des_calculs, la_date_epoch_6_fin_creation_fichiers_qgis) + Secondes_ecoulees(la_date_epoch_1_depart_programme, la_date_epoch_3_fin_preparation_des_donnees)) & " second(s)")
            ' Loading and checking use epochs 1, 2 and 3, which are set outside this handler.
            ' Example: 1 = 100, 2 = 118 and 3 = 130 give 18 s for loading and 12 s for checking.
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data loading : " & (Math.Round(Secondes_ecoulees(la_date_epoch_1_depart_programme, la_date_epoch_2_fin_chargement_des_donnees))) & " second(s)")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data checking and building : " & (Math.Round(Secondes_ecoulees(la_date_epoch_2_fin_chargement_des_donnees, la_date_epoch_3_fin_preparation_des_donnees))) & " second(s)")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Calculation time : " & (Math.Round(Secondes_ecoulees(la_date_epoch_4_debut_des_calculs, la_date_epoch_5_fin_des_calculs))) & " second(s)")
            ' The QGIS line below always measures from la_date_epoch_6_fin_creation_fichiers_svg,
            ' whether or not this svg line is shown.
            If creer_tous_les_fichiers_svg_bool = True Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing .svg files : " & (Math.Round(Secondes_ecoulees(la_date_epoch_5_fin_des_calculs, la_date_epoch_6_fin_creation_fichiers_svg))) & " second(s)")
            End If
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing QGIS .geojson and .csv files : " & (Math.Round(Secondes_ecoulees(la_date_epoch_6_fin_creation_fichiers_svg, la_date_epoch_6_fin_creation_fichiers_qgis))) & " second(s)")

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Calculation completed")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "The results are in the directory : ""_out_results""")
            ' A backslash is appended to the output folder here. The file name is built as
            ' log_run_, the run number, an underscore and the date string, with extension_txt
            ' passed on its own.
            Save_file_log_du_run(dossier_racine_output_result_qgis & "\", "log_run_" & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes, extension_txt)
            Free_memory_ne_marche_pas()

            ' MsgBox blocks until it is closed. The reset of parameters_loaded_bool below only
            ' happens after it returns.
            MsgBox("The result files are located in the directory " & dossier_racine_output_result_qgis, MsgBoxStyle.Information, "Calculations completed")
        End If

        ' This is reset after every click, including refused ones. Each new run therefore needs
        ' the parameters to be reloaded first.
        parameters_loaded_bool = False

    End Sub

    ' Seconds between two DateAndTime.Timer readings, allowing for one pass through midnight.
    Private Function Secondes_ecoulees(debut As Double, fin As Double) As Double
        ' The result comes from plain subtraction, with one day added when the end reading is
        ' smaller than the start. Example: a start of 86390 and an end of 15 give -86375, and
        ' adding 86400 gives 25 s.
        Dim ecart As Double = fin - debut
        If ecart < 0 Then ecart += 86400
        Return ecart
    End Function

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button_credits.Click
        MsgBox("John Smith 2014-2025 - @maker.example", MsgBoxStyle.Information, "Designer Programmer")
    End Sub

    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles _
        RadioButton_En.CheckedChanged
        ' CheckedChanged fires on both radio buttons when the choice moves. Acting only on the
        ' checked one keeps the refresh to one pass per switch.
        If RadioButton_En.Checked = True Then
            ' column_lang is set before the refresh calls so they work with the new language
            ' column.
            column_lang = 1   ' Langue Anglais col =
            ' The steps run in the same order as in the French handler: the period name, then the
            ' language-built labels in the parameters array, then the controls refreshed from that
            ' array.
            Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()
            Force_lang_and_labels_construits_de_lang_nom_matrice_dans_le_tableau_parametres()
            Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()
        End If
    End Sub

    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles _
        RadioButton_Fr.CheckedChanged
        If RadioButton_Fr.Checked = True Then
            ' Column 2 holds the French texts, against column 1 in the English handler. All three
            ' refresh calls below read column_lang after this assignment.
            column_lang = 2  ' Langue FR col =

            '=====================================================================================================================
            '
            ' --------------------- At this point is lang known.Otherwise see line titled 'Affectation et actualisation du nom de la periode retenue (matin, midi, soir ou douze heures)'
            '
            '======================================================================================================================
            Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()
            Force_lang_and_labels_construits_de_lang_nom_matrice_dans_le_tableau_parametres()

            Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()
        End If

    End Sub

    Private Sub RadioButton7_CheckedChanged(sender As Object, e As EventArgs) Handles _
        RadioButton_mih.CheckedChanged
        If RadioButton_mih.Checked = True Then
            ' The unit flag is set before the label refresh so that the refresh uses the new unit.
            speed_in_kph_unit = False
            ' Only the speed labels are rebuilt here. Unlike the language handlers, this does not
            ' refresh the period name.
            Force_labels_vitesse_choix_periode_dans_le_tableau_parametres()
            Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()
        End If
    End Sub

    Private Sub RadioButton8_CheckedChanged(sender As Object, e As EventArgs) Handles _
        RadioButton_kmh.CheckedChanged
        If RadioButton_kmh.Checked = True Then
            ' The steps match the mi/h handler, except that the flag is set to True, so the labels
            ' are rebuilt for km/h.
            speed_in_kph_unit = True
            Force_labels_vitesse_choix_periode_dans_le_tableau_parametres()
            Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()  ' Afficceh les données
        End If
    End Sub


    ''' <summary>
    ''' Afterwards, the parameters folder and parameters.csv always exist, and
    ''' parameter_folder_is_selected_bool is True, even when the file had to be created empty.
    ''' </summary>
    Public Sub recupere_le_repertoire_parametre()

        ' dossier_des_parametres 

        folder_parameters = folder_de_l_application_et_folder_root & "\_Q-Traf_parameters"

        ' Both paths are rebuilt from the application folder on every call. This overwrites the
        ' trailing backslash that an earlier call left on folder_parameters.
        adresse_complete_du_fichier_parameters_csv = folder_parameters & "\parameters.csv"

        ' The folder must exist before the StreamWriter below can create parameters.csv inside it.
        If Not Directory.Exists(folder_parameters) Then
            ' Path/Directory doesn't exists!
            Cree_directory_only_if_doesn_t_exist(folder_parameters)
        End If

        If Not File.Exists(adresse_complete_du_fichier_parameters_csv) Then
            ' The warning is shown both when the folder has just been created and when only the
            ' file was missing.
            Proc_warning_non_critical_without_termination("There is no ""parameters.csv"" file or no ""_Q-Traf_parameters"" folder")
            ' A newly created file has no content, so Run stays refused until the parameters are
            ' checked again.
            parameters_checked_and_ok_bool = False
            ' Creates the missing file
            Dim f As StreamWriter = New StreamWriter(adresse_complete_du_fichier_parameters_csv)
            ' Closing the writer at once leaves a parameters.csv of zero length.
            f.Close()
        End If

        ' This is computed from the full file path before the folder gets its trailing backslash.
        adresse_locale_du_fichier_parameters_csv = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_du_fichier_parameters_csv)
        ' From here on, folder_parameters ends with "\". Code that appends a file name must not
        ' add another separator.
        folder_parameters = folder_parameters & "\"

        ' The flag is set even after an empty file has been created. A Run click then shows the
        ' load and check warnings instead of the folder warning.
        parameter_folder_is_selected_bool = True

    End Sub

End Class
