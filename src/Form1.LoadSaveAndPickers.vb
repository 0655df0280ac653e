Imports System.IO

Partial Public Class Form1
    Inherits Form

    'This source file manages the graphical user interface and the menus
    'The main program in this part corresponds to:

    '1) Loading  the parameter folder and file parameters.csv with the button Load
    '(Module - 2nd read of the parameter file (after part 0, before part 1 )

    'as well as:

    '2) Routines for checking and limiting controls in the graphic interface

    '____________________________________________________________________________________________________________

    ' storage locations and reference directory
    ' strings variables are not voluntarily limited to dim length but must be dim large enough
    ' for Batch file copy  

    ' Full file addresses in the different folders of the application

    ' file  addresses in the different folders of the application

    Private Const extension_csv As String = ".csv" ' file extension

    ' file names without extension

    ' Run identifier and date

    ' global counter

    ' global counterfor loop

    ' global constants shared between subroutines but not modifiable in the interface
    ''' <summary>
    ''' Half width of the stroke drawn in the legends of the SVG maps.
    ''' </summary>
    Private Const demi_largeur_trait_legende_40 As Integer = 40

    ' array declaration with string type to store the parameters and inputs

    ' parameter status flags

    ' dynamic parameter panels

    ' language and speed unit choices

    Private Sub Button_Load_Click(sender As Object, e As EventArgs) Handles Button_Load_parameters.Click
        ' verifications to be made before execution
        '  installed version of Ruby (you will be prompted if it is missing)

        ' Call the routine of determination of the parameter folder provided through a button
        ' parameter folder 
        recupere_le_repertoire_parametre()

        ' The processing is encapsulated in a if
        If parameter_folder_is_selected_bool = True Then

            ' display the parameters and verification and file read  

            Programme_Part_0_de_7_init()

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

            ' Read the input parameters the parameters array (redim in the module)
            Programme_Part_2b_de_7_lit_parameters_file_ds_parameters_array()

            ' recuperer le Run number et en déduire le nom Repertoire_traj-s_Separes
            ' recuperer la langue
            ' recuperer l'unite speed et faire le scaling 
            Programme_Part_3_de_7_recupere_run_number_lang_choix_periode_jour_et_speed_depuis_array_parameters()

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            ' NO ERROR SENT at this stage
            ' Affecte les variables string langue2 et peak hour period if lang = 1 
            Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()

            ' pre-check formatting of paramters without sending error
            Programme_Part_4_de_7_Verif_les_formats_des_donnees_du_parameters_array_sans_creer_d_erreur()

            ' Part 5a runs only after Part 4 has set the flag, because 5a can raise errors on
            ' badly formatted values.
            If parameters_checked_and_ok_bool = True Then
                Programme_Part_5a_de_7_affecte_les_variables_parametres_cree_des_erreurs()
                Programme_Part_5b_affiche_les_log_des_variables_chargees()
            Else
                MsgBox("Some invalid parameters ! Correct and Save Parameters", vbInformation)
            End If

            ' This runs in both branches, so invalid values still reach the controls where the
            ' user can correct them.
            Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

            ' controls and vars to float used by slider and limit variables 
            parameters_loaded_bool = True
        End If
    End Sub

    ' 1) array parametres
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Leaving a tab copies every dynamic control into the array. Edits are therefore kept when
        ' the user switches tabs before saving.
        Force_valeurs_des_Dynamic_controls_des_tabs_dans_array_parameters()
    End Sub

    ' Save button above graphic windows to save parametrization window 
    Private Sub Button_Save_Click(sender As Object, e As EventArgs) Handles Button_Save.Click
        Procedure_d_enregistrement_du_fichier_parameters()
    End Sub

    ' sub called by "enregistrer les parametres" button
    ' keeps a numbered copy of the previous parameters file
    Public Sub Procedure_d_enregistrement_du_fichier_parameters()

        ' 1) Max controls  bounds
        Force_valeurs_des_Dynamic_controls_des_tabs_dans_array_parameters()

        ' Definit le numero du Run *(sert bien plus tard)
        Programme_Part_3_de_7_recupere_run_number_lang_choix_periode_jour_et_speed_depuis_array_parameters()

        ' NO ERROR SENT at this stage
        ' Affecte les variables string langue2 et peak hour period if lang = 1 
        Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()

        ' The language and unit label texts are written into the array here so that the saved file
        ' carries them.
        Force_lang_and_labels_construits_de_lang_nom_matrice_dans_le_tableau_parametres()

        Force_labels_vitesse_choix_periode_dans_le_tableau_parametres()

        ' 5) Call the routine of determination of the parameter folder provided through a button
        ' parameter folder 
        If parameter_folder_is_selected_bool = False Then
            recupere_le_repertoire_parametre()
        End If

        ' Start the script to save the parameters of parameters_new in the file parameters.csv in folder parameter 

        ' Copy file parameters.csv to parameters_old_x x : a number only not dim ( it must be rm by the batchfile) 
        ' 1) find new file name

        '1) Chercher le premier nom disponible au format parameters_old_x.csv
        compteur_int = 1
        ' The first free backup number is used, not one past the highest. For example, if
        ' parameters_old_1.csv and parameters_old_2.csv exist, the copy becomes
        ' parameters_old_3.csv. If only parameters_old_2.csv exists, the copy becomes
        ' parameters_old_1.csv. folder_parameters is joined by plain concatenation, so it must
        ' already end with a path separator.
        While File.Exists(folder_parameters + String.Format("{0}_{1}{2}", "parameters_old", compteur_int, extension_csv))
            compteur_int += 1
        End While

        ' The copy does not overwrite, and the loop above guarantees the target name is free. It
        ' must run before the save below, or the previous contents are lost. If parameters.csv
        ' does not exist, File.Copy throws and nothing is saved.
        File.Copy(folder_parameters + "parameters.csv", folder_parameters + String.Format("{0}_{1}", "parameters_old", compteur_int) + extension_csv)

        Save_le_tableau_parameter_dans_le_file_parameter_HDD(folder_parameters + "parameters.csv")

        '--------------------------------------------------------------------------------------------------

        'rafraichis les tableaux et labels du tableau de paramétrage
        ' Message in the Log window 
        Programme_Part_0_de_7_init()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' Check  formatting of the Parameter values
        ' Put  Parameters  in right type and without errors  into the routine below
        Programme_Part_2b_de_7_lit_parameters_file_ds_parameters_array()
        Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

        Programme_Part_4_de_7_Verif_les_formats_des_donnees_du_parameters_array_sans_creer_d_erreur()

        If parameters_checked_and_ok_bool = True Then
            Programme_Part_5a_de_7_affecte_les_variables_parametres_cree_des_erreurs()
            Programme_Part_5b_affiche_les_log_des_variables_chargees()
        Else
            MsgBox("Some invalid parameters ! Correct and Save Parameters", vbInformation)
        End If

    End Sub

    ''' <summary>
    ''' Copies every dynamic control into var_array_parameters_string. A control named
    ''' Tab_control_&lt;row&gt;_&lt;col&gt; writes cell (row, col). Text boxes copy their text.
    ''' Check boxes are read only on the scenario and vehicle panels, giving "1" when checked and
    ''' "0" when not. Those check boxes are parsed without a prefix test, so all of them must follow
    ''' the naming pattern.
    ''' </summary>
    Public Sub Force_valeurs_des_Dynamic_controls_des_tabs_dans_array_parameters()

        ' then get and  set param according to the parameter checkBox positions 
        ' This must be called everytime a dynamic control is pressed/changes value
        Dim panels() As Panel = {
    dynamicPanel_Parameters_Files_1,
    dynamicPanel_Parameters_Scenarios_2,
    dynamicPanel_Parameters_Vehicles_3,
    dynamicPanel_Parameters_Link_Categories_4,
    dynamicPanel_Parameters_Calculation_5,
    dynamicPanel_Curves_6,
    dynamicPanel_Parameters_Miscellaneous_7
}
        ' Loop through all dynamic panels
        For Each panel In panels
            For Each ctrl As Control In panel.Controls
                If TypeOf ctrl Is TextBox AndAlso ctrl.Name.StartsWith("Tab_control_") Then
                    Dim txtBox As TextBox = CType(ctrl, TextBox)
                    var_array_parameters_string(Recupere_ligne_du_ctrl(txtBox.Name), Recupere_colonne_du_ctrl(txtBox.Name)) = txtBox.Text

                End If

                ' loop through all checkBoxes (Header and Body 1)
                If TypeOf ctrl Is CheckBox And (panel Is dynamicPanel_Parameters_Scenarios_2 Or panel Is dynamicPanel_Parameters_Vehicles_3) Then
                    Dim checkBox As CheckBox = CType(ctrl, CheckBox)
                    'Checked state changed from unchecked to checked

                    ' DECODING 
                    If checkBox.Checked = True Then
                        var_array_parameters_string(Recupere_ligne_du_ctrl(checkBox.Name), Recupere_colonne_du_ctrl(checkBox.Name)) = "1"
                        ' decodage TIMESTAMP, affichage et traces pour les cases à cocher
                        ' NB les valeurs sont forcées (arbitrairement) lorsque les case sont cochees 
                        If Recupere_ligne_du_ctrl(checkBox.Name) >= 33 And Recupere_ligne_du_ctrl(checkBox.Name) <= 36 Then
                            ' recuperer index 33-32=1 ... 36-32=4
                            var_array_parameters_string(31, 2) = CStr(Recupere_ligne_du_ctrl(checkBox.Name) - 32)
                        End If

                        ' pick up Line stipple item (solid, dash or dot)
                        If Recupere_ligne_du_ctrl(checkBox.Name) = 39 Then
                            var_array_parameters_string(40, 2) = "0"
                            If Recupere_colonne_du_ctrl(checkBox.Name) = 2 Then
                                var_array_parameters_string(40, 2) = "1"
                            End If

                            If Recupere_colonne_du_ctrl(checkBox.Name) = 4 Then
                                var_array_parameters_string(40, 2) = "2"
                            End If

                        End If
                    Else 'so check box unchecked
                        var_array_parameters_string(Recupere_ligne_du_ctrl(checkBox.Name), Recupere_colonne_du_ctrl(checkBox.Name)) = "0"

                    End If
                End If
            Next
        Next

    End Sub

#Region "Openning of the windows displaying the .png description files in resources"


    ' HELP BUTTONS files
    Private Sub HelpLabel_Click_links(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.file_structure_LINKS_VA1, "LINKS geojson file structure")

    End Sub

    Private Sub HelpLabel_Click_zones(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.file_structure_ZONES_VA1, "ZONES geojson file structure")

    End Sub

    Private Sub HelpLabel_Click_pr(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.file_structure_PR_VA1, "P+R geojson file structure")

    End Sub

    Private Sub HelpLabel_Click_matrix(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.file_structure_matrix_VA1, "MATRIX file structure")

    End Sub

    ' HELP BUTTONS vehicles
    Private Sub HelpLabel_Click_vehicles(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.vehicles_data_structure_VA1, "VEHICLES data structure")

    End Sub

    ' HELP BUTTONS matrix file name structure explanation
    Private Sub HelpLabel_Click_matrix_file_name(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.file_matrix_name_structure_VA1, "Matrix file name description")

    End Sub

    ' HELP BUTTONS curves
    Private Sub HelpLabel_Click_curves(sender As Object, e As EventArgs)
        Affiche_la_fenetre_d_aide(My.Resources.time_flow_curves_VA1, "Time(Flow) curves")

    End Sub

    'Modèle pour créer d'autres fonctions d'ouverture de nouvelles fenêtres
    'Cette fonction est générique
    Public Sub Affiche_la_fenetre_d_aide(mon_fichier_image_dans_resources As Image, window_title As String)

        ' state shared by the mouse handlers of the image window
        Dim viewerContext As New ImageViewerContext()

        ' Create a new Form
        Dim newFormFenbeTia As New Form()
        newFormFenbeTia.Text = window_title

        ' Set form size to 800,600
        newFormFenbeTia.Size = New Size(800, 600)

        viewerContext._scrollPanel = New Panel()
        viewerContext._scrollPanel.Dock = DockStyle.Fill
        viewerContext._scrollPanel.AutoScroll = True

        ' Create PictureBox
        viewerContext._imageBox = New PictureBox()
        viewerContext._imageBox.Image = mon_fichier_image_dans_resources
        viewerContext._imageBox.SizeMode = PictureBoxSizeMode.StretchImage
        ' With StretchImage and a box the size of the image, the image starts at its native scale.
        ' The scroll panel then provides scroll bars when the image is larger than the window.
        viewerContext._imageBox.Size = mon_fichier_image_dans_resources.Size ' Adjust size to image

        viewerContext._scrollPanel.Controls.Add(viewerContext._imageBox)
        newFormFenbeTia.Controls.Add(viewerContext._scrollPanel)
        viewerContext._isPanning = False
        ' les curseurs
        AddHandler viewerContext._imageBox.MouseDown, AddressOf viewerContext.HandlePanStart
        AddHandler viewerContext._imageBox.MouseUp, AddressOf viewerContext.HandlePanEnd
        AddHandler viewerContext._imageBox.MouseMove, AddressOf viewerContext.HandlePanMove
        AddHandler viewerContext._imageBox.MouseWheel, AddressOf viewerContext.HandleZoom

        ' Initial focus and update
        viewerContext._imageBox.Focus()
        newFormFenbeTia.Show()
    End Sub

#End Region

#Region "Select  files and directories"
    Private Sub Open_Links_File_with_Icon_Click(sender As Object, e As EventArgs)
        Using openFileDialog As New OpenFileDialog()
            openFileDialog.InitialDirectory = folder_de_l_application_et_folder_root
            openFileDialog.Title = "Links file"

            ' view only  GeoJSON files with filters
            openFileDialog.Filter = "GeoJSON files (*.geojson)|*.geojson"

            If openFileDialog.ShowDialog() = DialogResult.OK Then
                ' display the chosen file path in the Textbox

                adresse_complete_reseau_geojson = openFileDialog.FileName
                file_name_avec_extension_reseau_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_reseau_geojson)
                ' si un initial file_name_avec_extension_reseau_geojson.geojson existe alors ouvreo
                If Not File.Exists(adresse_complete_reseau_geojson) Then
                    Proc_warning_non_critical_without_termination("There is no network file " + adresse_complete_reseau_geojson)
                    ' A missing file clears the check flag, but the path below is still stored in
                    ' the array and shown.
                    parameters_checked_and_ok_bool = False
                End If
                adresse_locale_reseau_geojson = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_reseau_geojson)

                ' update the parameter array and labels
                multiple_col = 2
                ' Row 10, column 2 holds the local address of the network file. Zones use row 12,
                ' P+R row 14, trip matrices row 19 and results row 21.
                var_array_parameters_string(10, multiple_col) = adresse_locale_reseau_geojson
                ' Forces labels and parameters to this  array
                Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

                ' The init is run again after a path change so that it works from the new address.
                Programme_Part_0_de_7_init()

                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            End If
        End Using
    End Sub



    Private Sub Open_File_zones_Icon_Click(sender As Object, e As EventArgs)
        Using openFileDialog As New OpenFileDialog()
            ' Set the initial directory (optional)
            openFileDialog.InitialDirectory = folder_de_l_application_et_folder_root
            ' Set the dialog title 
            openFileDialog.Title = "Zone file"

            ' View only  GeoJSON files with filters
            openFileDialog.Filter = "GeoJSON files (*.geojson)|*.geojson"

            If openFileDialog.ShowDialog() = DialogResult.OK Then
                ' display the chosen file path in the Textbox

                adresse_complete_zones_geojson = openFileDialog.FileName
                file_name_avec_extension_zones_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_zones_geojson)
                ' si un initial file_name_avec_extension_zones_geojson.geojson existe alors ouvreo
                If Not File.Exists(adresse_complete_zones_geojson) Then
                    Proc_warning_non_critical_without_termination("There is no network file " + adresse_complete_zones_geojson)
                    parameters_checked_and_ok_bool = False
                End If

                'redondant avec la ligne 1 dans Programme_Part_3_de_7_recupere_run_number_lang_choix_periode_jour_et_speed_depuis_array_parameters()
                adresse_locale_zones_geojson = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_zones_geojson)

                ' update the parameter array and labels
                multiple_col = 2
                var_array_parameters_string(12, multiple_col) = adresse_locale_zones_geojson
                ' Forces labels and parameters to this  array
                Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

                Programme_Part_0_de_7_init()
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            End If
        End Using
    End Sub

    Private Sub Open_File_PR_Icon_Click(sender As Object, e As EventArgs)
        Using openFileDialog As New OpenFileDialog()
            ' Set the initial directory (optional)
            openFileDialog.InitialDirectory = folder_de_l_application_et_folder_root
            ' Set the dialog title 
            openFileDialog.Title = "PR file"

            ' view only  GeoJSON files with filters
            openFileDialog.Filter = "GeoJSON files (*.geojson)|*.geojson"

            If openFileDialog.ShowDialog() = DialogResult.OK Then
                ' display the chosen file path in the Textbox

                adresse_complete_poles_d_echange_geojson = openFileDialog.FileName
                file_name_avec_extension_noeuds_de_correspondance_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_poles_d_echange_geojson)
                ' si un initial file_name_avec_extension_noeuds_de_correspondance_geojson.geojson existe alors ouvreo
                If Not File.Exists(adresse_complete_poles_d_echange_geojson) Then
                    Proc_warning_non_critical_without_termination("There is no network file " + adresse_complete_poles_d_echange_geojson)
                    parameters_checked_and_ok_bool = False
                End If
                adresse_locale_poles_d_echange_geojson = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_poles_d_echange_geojson)

                ' update the parameter array and labels
                multiple_col = 2
                ' ajout de 2 sur les lignes standards pour le numero de colonne
                var_array_parameters_string(14, multiple_col) = adresse_locale_poles_d_echange_geojson
                ' Forces labels and parameters to this  array
                Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

                Programme_Part_0_de_7_init()

                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

            End If
        End Using
    End Sub

    Private Sub Select_matrix_Folder_with_Icon_Click(sender As Object, e As EventArgs)
        Dim myFolderBrowser As New FolderBrowserDialog
        myFolderBrowser.SelectedPath = folder_de_l_application_et_folder_root

        Try
            ' RootFolder Desktop lets the user browse any drive, while SelectedPath opens the
            ' dialog at the application root.
            myFolderBrowser.RootFolder = System.Environment.SpecialFolder.Desktop
            If myFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
                adresse_complete_trip_matrices_folder = myFolderBrowser.SelectedPath
            Else
                ' keep the configured folder when the dialog is cancelled
                myFolderBrowser.Dispose()
                Exit Sub
            End If
        Catch
            myFolderBrowser.Dispose()
            Exit Sub
        End Try

        ' disposer des ressources inutiles
        myFolderBrowser.Dispose()

        ' envoyer l'adresse dans la variable locale
        adresse_locale_trip_matrices_folder = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_trip_matrices_folder)

        ' update the parameter array and labels
        multiple_col = 2

        ' ajout de 2 sur les lignes standards pour le numero de colonne
        var_array_parameters_string(19, multiple_col) = adresse_locale_trip_matrices_folder
        ' Forces labels and parameters to this  array
        Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

        Programme_Part_0_de_7_init()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
    End Sub

    Private Sub Select_result_Folder_with_Icon_Click(sender As Object, e As EventArgs)
        Dim myFolderBrowser As New FolderBrowserDialog
        myFolderBrowser.SelectedPath = folder_de_l_application_et_folder_root

        Try
            myFolderBrowser.RootFolder = System.Environment.SpecialFolder.Desktop
            If myFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
                adresse_complete_results_folder = myFolderBrowser.SelectedPath
            Else
                ' keep the configured folder when the dialog is cancelled
                myFolderBrowser.Dispose()
                Exit Sub
            End If
        Catch
            myFolderBrowser.Dispose()
            Exit Sub
        End Try

        ' disposer des ressources inutiles
        myFolderBrowser.Dispose()

        ' envoyer l'adresse dans la variable locale
        adresse_locale_results_folder = Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_results_folder)

        ' update the parameter array and labels
        multiple_col = 2
        ' ajout de 2 sur les lignes standards pour le numero de colonne
        var_array_parameters_string(21, multiple_col) = adresse_locale_results_folder
        ' Forces labels and parameters to this  array
        Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()

        Programme_Part_0_de_7_init()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number : " + Numero_du_run_as_str + "   " + "(date : " + date_nom_fichier_avec_les_minutes + ")")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
    End Sub


    Public Sub Parameters_array_forced_in_Labels_and_Tab_dynamic_controls()
        '1) force les maj de noms anglais ou français  à l'affichage
        Force_les_maj_noms_anglais_ou_francais_a_l_affichage()
        '2) Force le contenu du parameters_array dans les dynamic controls des tabs et les labels
        Force_le_contenu_du_parameters_array_in_dynamic_controls_des_tabs()
    End Sub

#End Region

    ''' <summary>
    ''' Labels are matched by name with row and column padded to three digits. For example, row 33
    ''' in column 3 is "Label_033_003", and row 227 in column 4 is "Label_227_004". When none of the
    ''' radio buttons in a pair is checked, that group of labels keeps its old text.
    ''' </summary>
    Public Sub Force_les_maj_noms_anglais_ou_francais_a_l_affichage()


        ' then get and  set param according to the parameter checkBox positions 
        ' This must be called everytime a dynamic control is pressed/changes value
        Dim panels() As Panel = {
    dynamicPanel_Parameters_Files_1,
    dynamicPanel_Parameters_Scenarios_2,
    dynamicPanel_Parameters_Vehicles_3,
    dynamicPanel_Parameters_Link_Categories_4,
    dynamicPanel_Parameters_Calculation_5,
    dynamicPanel_Curves_6,
    dynamicPanel_Parameters_Miscellaneous_7
}

        ' Loop through all dynamic panels
        For Each panel In panels
            For Each ctrl As Control In panel.Controls
                If TypeOf ctrl Is Label AndAlso ctrl.Name.StartsWith("Label_") Then
                    Dim ActifLabel As Label = CType(ctrl, Label)

                    ' maj des unites de vitesse (0_  à m/s)
                    If RadioButton_kmh.Checked Or RadioButton_mih.Checked Then
                        multiple_col = 4
                        If ActifLabel.Name = "Label_" + "227_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(227, multiple_col)
                        End If
                    End If

                    ' maj des attributs links

                    If RadioButton_En.Checked Or RadioButton_Fr.Checked Then
                        multiple_col = 3
                        'Lignes 033 à 036 - renommage en anglais ou français
                        If ActifLabel.Name = "Label_" + "033_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(33, multiple_col)
                        End If

                        If ActifLabel.Name = "Label_" + "034_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(34, multiple_col)
                        End If

                        If ActifLabel.Name = "Label_" + "035_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(35, multiple_col)
                        End If

                        If ActifLabel.Name = "Label_" + "036_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(36, multiple_col)
                        End If


                        ' maj des unités de distances 
                        multiple_col = 3
                        If ActifLabel.Name = "Label_" + "081_" + multiple_col.ToString("D3") Then
                            ActifLabel.Text = var_array_parameters_string(81, multiple_col)
                        End If

                    End If
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Pushes the array back into the controls. Only the exact string "1" checks a box; "0", an
    ''' empty string or Nothing all uncheck it. Setting Checked raises CheckedChanged. If
    ''' exclusivity handlers are attached, they run during this loop, so with two "1" cells in one
    ''' group the later control stays checked.
    ''' </summary>
    Public Sub Force_le_contenu_du_parameters_array_in_dynamic_controls_des_tabs()


        ' then get and  set param according to the parameter checkBox positions 
        ' This must be called everytime a dynamic control is pressed/changes value
        Dim panels() As Panel = {
dynamicPanel_Parameters_Files_1,
dynamicPanel_Parameters_Scenarios_2,
dynamicPanel_Parameters_Vehicles_3,
dynamicPanel_Parameters_Link_Categories_4,
dynamicPanel_Parameters_Calculation_5,
dynamicPanel_Curves_6,
dynamicPanel_Parameters_Miscellaneous_7
}

        ' Loop through all dynamic panels
        For Each panel In panels
            For Each ctrl As Control In panel.Controls

                If ctrl.Name.StartsWith("Tab_control_") AndAlso TypeOf ctrl Is CheckBox AndAlso (panel Is dynamicPanel_Parameters_Scenarios_2 Or panel Is dynamicPanel_Parameters_Vehicles_3) Then
                    Dim checkBox As CheckBox = CType(ctrl, CheckBox)
                    'Checked state changed from unchecked to checked

                    ' DECODING 
                    If var_array_parameters_string(Recupere_ligne_du_ctrl(checkBox.Name), Recupere_colonne_du_ctrl(checkBox.Name)) = "1" Then
                        checkBox.Checked = True
                    Else
                        checkBox.Checked = False
                    End If

                End If

                If ctrl.Name.StartsWith("Tab_control_") AndAlso TypeOf ctrl Is TextBox Then
                    Dim txtBox As TextBox = CType(ctrl, TextBox)
                    txtBox.Text = var_array_parameters_string(Recupere_ligne_du_ctrl(txtBox.Name), Recupere_colonne_du_ctrl(txtBox.Name))

                End If

            Next
        Next
    End Sub

#Region "Code Execution of the dynamic objects"
    ''' <summary>
    ''' Takes a name such as Tab_control_033_002 and returns 33. The first "Tab_control_".Length
    ''' characters are cut without checking them, so a shorter name throws. A non-numeric part makes
    ''' CInt throw. Any other number of "_" parts shows a message and returns -1, which is never a
    ''' valid array index.
    ''' </summary>
    Public Function Recupere_ligne_du_ctrl(ByVal control_name As String) As Integer
        Dim parts As String()
        ' Supprimer Tab_control_ du début de la chaîne
        control_name = control_name.Substring("Tab_control_".Length)

        parts = control_name.Split("_"c)


        If parts.Length = 2 Then
            Return CInt(parts(0))
        Else
            MsgBox("Check error 2971")

            Return -1
        End If

    End Function

    ''' <summary>
    ''' Same parsing as Recupere_ligne_du_ctrl, returning the second part. For example,
    ''' Tab_control_033_002 gives 2. The same -1 and exception cases apply.
    ''' </summary>
    Public Function Recupere_colonne_du_ctrl(ByVal control_name As String) As Integer
        Dim parts As String()
        ' Supprimer Tab_control_ du début de la chaîne
        control_name = control_name.Substring("Tab_control_".Length)

        parts = control_name.Split("_"c)


        If parts.Length = 2 Then
            Return CInt(parts(1))
        Else
            MsgBox("Check error 2972")
            Return -1
        End If

    End Function


    ''' <summary>
    ''' Bounds are inclusive on both rows and columns. Every check box on the panel is parsed, so
    ''' all of them must carry a Tab_control_&lt;row&gt;_&lt;col&gt; name, even those outside the
    ''' range.
    ''' </summary>
    Private Function Create_list_of_CheckBoxes(ByVal targetPanel As Panel, ByVal ligne1 As Integer, ByVal ligne2 As Integer, ByVal col1 As Integer, ByVal col2 As Integer) As List(Of CheckBox)
        Dim mes_Checkbox_in_panel As New List(Of CheckBox)

        For Each ctrl As Control In targetPanel.Controls
            If TypeOf ctrl Is CheckBox Then
                Dim mon_ctrl As CheckBox = CType(ctrl, CheckBox)
                If Recupere_ligne_du_ctrl(mon_ctrl.Name) >= ligne1 And Recupere_ligne_du_ctrl(mon_ctrl.Name) <= ligne2 Then
                    If Recupere_colonne_du_ctrl(mon_ctrl.Name) >= col1 And Recupere_colonne_du_ctrl(mon_ctrl.Name) <= col2 Then
                        mes_Checkbox_in_panel.Add(mon_ctrl)
                    End If
                End If
            End If
        Next

        Return mes_Checkbox_in_panel
    End Function


    ' Make exclusive the selection of checkboxes for timestamps
    Private Sub Make_exclusive_checkboxes(ByVal checkBoxes As List(Of CheckBox))

        For Each checkBox In checkBoxes
            AddHandler checkBox.CheckedChanged, Sub(sender, e)
                                                    If CType(sender, CheckBox).Checked Then
                                                        For Each box In checkBoxes
                                                            If box IsNot sender Then
                                                                box.Checked = False
                                                            End If
                                                        Next
                                                    End If
                                                End Sub
        Next
    End Sub
#End Region


End Class
