Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Sub Identifie_le_repertoire_de_l_appli_inutilise()
        '++++++++++++++++++++++++++++++++++++++++++
        'identifie le dossier contenant le projet en cours a partir du dossier parent initial
        'si le fichier des parametres des scenarios s'y trouve
        '+++++++++++++++++++++++++++++++++++++++

        If File.Exists(dossier_parent_initial & "scenarios_parameters.xlsx") Then
            dossier_parent_identifie = dossier_parent_initial
        End If

        ' This is logged even when the file is absent, in which case dossier_parent_identifie
        ' keeps its previous value.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Le repertoire de l'appli ou il faut mettre le fichier 'parametres' et les repertoires : " & dossier_parent_identifie)
    End Sub


#Region "recuperation du dossier ou se trouve tous les dossiers du projets de traffic model"
    Sub Fenetre_de_recuperation_du_repertoire_de_la_modelisation()

        'Lance la fenetre qui consiste a appeler la fenetre Choix_dossier_niveau_2 dans laquelle
        'l utilisateur choisit un directory, celui qui doit etre le dossier_parent_de_recherche
        Fenetre_Choix_Dossier_section()
        ' The chosen folder becomes the current directory, so relative paths resolve under it.
        Directory.SetCurrentDirectory(dossier_parent_identifie)
    End Sub

#End Region

    ''' <summary>
    ''' GetCurrentDirectory returns the path without a trailing separator, except at a drive root.
    ''' The "\" prefixes added to dossier_parent_identifie elsewhere rely on that.
    ''' </summary>
    Sub Recupere_automatiquement_le_repertoire_de_la_modelisation()
        dossier_parent_identifie = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(dossier_parent_identifie)
    End Sub

#Region "recupere_date_actuelle"
    Sub Recupere_la_date_actuelle()
        'recupere la date actuelle
        annee_as_string = CStr(DateTime.Now.Year - 2000)
        month_as_string = CStr(DateTime.Now.Month)
        If DateTime.Now.Month < col_arbo Then month_as_string = "0" & month_as_string
        day_as_string = CStr(DateTime.Now.Day)
        If DateTime.Now.Day < col_arbo Then day_as_string = "0" & day_as_string
        hour_as_string = CStr(DateTime.Now.Hour)
        If DateTime.Now.Hour < col_arbo Then hour_as_string = "0" & hour_as_string
        min_as_string = CStr(DateTime.Now.Minute)
        If DateTime.Now.Minute < col_arbo Then min_as_string = "0" & min_as_string
        ' The stamp is year minus 2000, month, day, "_", hour, "h", minute. The two shorter forms
        ' drop the minutes, then the hour part.
        date_nom_fichier_avec_les_minutes = annee_as_string & month_as_string & day_as_string & "_" & hour_as_string & "h" & min_as_string
        date_nom_fichier_sans_les_minutes = annee_as_string & month_as_string & day_as_string & "_" & hour_as_string & "h"
        date_nom_fichier_sans_les_heures = annee_as_string & month_as_string & day_as_string
    End Sub

#End Region

#Region "divers check et creation de dossier s'il n'existe pas"

    ''' <summary>
    ''' dossier_parent_identifie must be set before this check.
    ''' </summary>
    Sub Verifie_que_le_prog_est_dans_le_bon_directory()

        directory_avec_chemin_complet = dossier_parent_identifie & dossier_input_base
        If My.Computer.FileSystem.DirectoryExists(directory_avec_chemin_complet) = False Then
            Proc_warning_critical_and_termination("There is no directory \_in_traffic_model_data\ in the directory of the program. Move the program in the directory of your project")
        End If
    End Sub

    ''' <summary>
    ''' FileSystem.CreateDirectory also creates missing parent folders, and an existing folder is
    ''' left as is.
    ''' </summary>
    Sub Cree_directory_only_if_doesn_t_exist(ByVal nom_du_directory_local As String)

        If My.Computer.FileSystem.DirectoryExists(nom_du_directory_local) = False Then
            My.Computer.FileSystem.CreateDirectory(nom_du_directory_local)
        End If

    End Sub

#End Region

#Region "RECUPERE_LA_VERSION_DU_PROGRAMME"
    Sub Recupere_la_version_du_programme()

        'on regarde quels sont les dossiers
        '----------------------------------
        nom_complet_du_dossier_numero_du_run = dossier_parent_identifie
        version_du_programme_as_str = ""
        ' Keeps the name of the last .exe found in the folder, and stays "" when there is none.
        For Each fichier_txt In System.IO.Directory.GetFiles(nom_complet_du_dossier_numero_du_run, "*.exe")
            version_du_programme_as_str = System.IO.Path.GetFileNameWithoutExtension(fichier_txt)
        Next

    End Sub

#End Region

#Region "RECUPERE_LE_NUMERO_DU_RUN"
    ''' <summary>
    ''' The run counter exists only as a file name. Each .txt file is deleted, and the last name
    ''' seen is kept. An empty file named one higher is then written. With "7.txt" present this run
    ''' reads "7" and leaves "8.txt". With none it reads "1" and leaves "2.txt". A non-numeric name
    ''' makes CInt raise an exception.
    ''' </summary>
    Sub Numero_du_run()
        nom_complet_du_dossier_numero_du_run = dossier_parent_identifie & "\run_number"
        Cree_directory_only_if_doesn_t_exist(nom_complet_du_dossier_numero_du_run)

        'on regarde quels sont les dossiers
        '----------------------------------
        Numero_du_run_as_str = "1"
        ' If several .txt files are present, the one listed last by GetFiles wins, and that
        ' listing order is not guaranteed.
        For Each fichier_txt In System.IO.Directory.GetFiles(nom_complet_du_dossier_numero_du_run, "*.txt")
            Numero_du_run_as_str = System.IO.Path.GetFileNameWithoutExtension(fichier_txt)
            'on efface le fichier
            System.IO.File.Delete(nom_complet_du_dossier_numero_du_run & "\" & Numero_du_run_as_str & extension_txt)
        Next

        'on ecrit le nouveau numero
        '--------------------------
        Dim writer2 As New StreamWriter(nom_complet_du_dossier_numero_du_run & "\" & CStr(CInt(Numero_du_run_as_str) + 1) & extension_txt)
        writer2.Close()

    End Sub

#End Region

    Sub Cree_dossier_des_resultats_svg()

        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_svg)

        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_arbos_svg)

    End Sub

    Sub Cree_dossier_des_resultats_qgis()

        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_result_qgis)

    End Sub

#Region "Fonction_redim_et_remplit_mon_fichier_csv"

    Sub Cree_dossier_des_matrices_calees()

        ' column_folder_text must already be filled by Charge_les_noms_lang_des_repertoires_csv,
        ' because entry 14 supplies the folder name.
        dossier_racine_output_matrices_calees = dossier_parent_identifie & dossier_input_base & column_folder_text(14) & "\"

        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_matrices_calees)

    End Sub

    Sub Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(ByVal nbr_de_lignes_local2 As Integer, ByVal nbr_de_colonnes_local2 As Integer, ByVal nom_fichier_csv_ss_extension_local As String)

        'je commence a calculer en vrai
        '------------------------------


        'reaffirme les parametres
        '------------------------
        ReDim contenu_du_fichier_txt_csv_en_tableau(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)

        'vide le contenu du tableau qui a pu bascule dans le tableau contenu dans un turn precedent de file selection
        '------------------------------------------------------------------------------------------------------------
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = ""

            Next colonne
        Next ligne

        'Lit le fichier et balance ses colonnes dans le tableau
        '------------------------------------------------------
        If File.Exists(nom_fichier_csv_ss_extension_local & extension_csv) Then
            ' Callers read le_fichier_existe to tell a missing file from one that was read.
            le_fichier_existe = True

            'calcul de mes variables pour lire le fichier
            '--------------------------------------------
            nombre_de_lignes_du_fichier = 0
            nombre_de_colonnes_du_fichier = 0

            Dim sr = New StreamReader(nom_fichier_csv_ss_extension_local & extension_csv) ' defini tous les fichiers avec un filestream
            ligne = 0
            ' Reading stops at end of file or once nbr_de_lignes_local2 lines are read, and later
            ' lines are ignored. Blank lines still advance ligne and leave their row as empty
            ' strings, so row numbers match file line numbers.
            While Not (sr.Peek = -1 Or ligne = nbr_de_lignes_local2)

                ligne += 1 : Ligne_en_cours_as_string = sr.ReadLine ' readline lit toute la ligne alors que read lit seulement un caractere

                If Ligne_en_cours_as_string <> "" Then
                    ' The added ";" makes every cell, the last one included, end on a separator,
                    ' so the scan below stops on a ";" before the end of the string. With "a;;c"
                    ' the cells read are "a", "" and "c".
                    Ligne_en_cours_as_string = Ligne_en_cours_as_string & ";"

                    colonne = 0
                    ' Cells past nbr_de_colonnes_local2 on a line are dropped.
                    Do
                        colonne += 1
                        'on compte le nombres de caracteres non vides sur la chaine de caractere, ie on compte le nombre de caracteres
                        nbre_car = -1 ' toujours la meme pour tous les fichiers
                        cellule_string = ""
                        ' Counts characters up to the first ";", so nbre_car ends as the cell
                        ' length, and Remove(0, nbre_car + 1) then drops the cell and its
                        ' separator.
                        Do
                            nbre_car += 1

                        Loop Until (Ligne_en_cours_as_string.Substring(nbre_car, 1) = ";" Or nbre_car = Ligne_en_cours_as_string.Length)

                        'on lit et on avance tant qu'on est pas sur un ";" ou qu'on est pas sur la derniere case de la ligne en cours
                        cellule_string = Ligne_en_cours_as_string.Substring(0, nbre_car)

                        'on supprime le mot juste lu et le pt virgule dans le stream pour pouvoir avancer
                        Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, nbre_car + 1)

                        'Remet tous les fichiers dans des tableaux
                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = cellule_string
                    Loop Until Ligne_en_cours_as_string.Length = 0 Or colonne = nbr_de_colonnes_local2
                    'on sort quand on arrive a la derniere case de la ligne ds fichier d'entree ou qd on depasse le nbr de cases dans le tableau en dimension ou qd on a plus rien a lire de la ligne

                    'met a jour le nombre de colonne du fichier, au besoin
                    If colonne > nombre_de_colonnes_du_fichier Then nombre_de_colonnes_du_fichier = colonne

                End If

            End While
            ' This count includes blank lines and never exceeds nbr_de_lignes_local2.
            nombre_de_lignes_du_fichier = ligne 'ramene a la derniere ligne
            sr.Close()
        Else
            le_fichier_existe = False
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    There is NO file : " & nom_fichier_csv_ss_extension_local & extension_csv)
        End If

    End Sub

    'cette procedure crée mon fichier csv à partir du contenu brut du fichier csv passe en resources dans les proprietes
    Sub Redim_et_remplit_mon_tableau_a_partir_du_contenu_txt_brut_d_un_fichier_csv_passe_en_ressources_dans_propriete(ByVal nbr_de_lignes_local2 As Integer, ByVal nbr_de_colonnes_local2 As Integer, ByVal mon_contenu_txt_local As String)

        'je commence a calculer en vrai
        '------------------------------


        'reaffirme les parametres
        '------------------------
        ReDim contenu_du_fichier_txt_csv_en_tableau(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)

        'vide le contenu du tableau qui a pu bascule dans le tableau contenu dans un turn precedent de file selection
        '------------------------------------------------------------------------------------------------------------
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = ""

            Next colonne
        Next ligne


        ligne = 0 : colonne = 0
        string_reste_du_fichier = mon_contenu_txt_local
        ' Rows split on string_de_fin_de_ligne and cells on ";". Unlike the file reader, a
        ' trailing ";" adds no empty cell here. No row or column cap applies, so the text must fit
        ' the dimensions given.
        Do
            ligne += 1
            colonne = 1

            position_du_premier_lr_fin_de_ligne = string_reste_du_fichier.IndexOf(string_de_fin_de_ligne)
            If position_du_premier_lr_fin_de_ligne >= 0 Then
                Ligne_en_cours_as_string = string_reste_du_fichier.Substring(0, position_du_premier_lr_fin_de_ligne)
                ' Skips two characters past the match, so string_de_fin_de_ligne is taken to be
                ' two characters long; a marker of another length would cut into the next line or
                ' leave part of itself behind.
                string_reste_du_fichier = string_reste_du_fichier.Remove(0, position_du_premier_lr_fin_de_ligne + 2)
                Do

                    position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(";")
                    If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then
                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)
                        Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)
                        colonne += 1
                    Else
                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string
                        Ligne_en_cours_as_string = ""
                    End If
                Loop While Ligne_en_cours_as_string.Length > 0
            Else
                ' A last line without a terminator is parsed the same way, and an empty remainder
                ' just ends the loop.
                If string_reste_du_fichier.Length > 0 Then
                    'derniere ligne sans fin de ligne
                    Ligne_en_cours_as_string = string_reste_du_fichier
                    string_reste_du_fichier = ""
                    Do

                        position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(";")
                        If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then
                            contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)
                            Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)
                            colonne += 1
                        Else
                            contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string
                            Ligne_en_cours_as_string = ""
                        End If
                    Loop While Ligne_en_cours_as_string.Length > 0
                Else
                    string_reste_du_fichier = ""
                End If
            End If

        Loop While string_reste_du_fichier.Length > 0
    End Sub

#End Region

#Region "Functions_qui_verifie_si_a_entree_valide"
    Function Cell_pas_vide(ByVal my_local_string As String) As Boolean
        Cell_pas_vide = False
        If my_local_string <> "" Then Cell_pas_vide = True
    End Function

    ''' <summary>
    ''' Accepts only 1 to 12 characters that are all the digits 0 to 9. "0", "000" and leading zeros
    ''' pass, while signs, spaces, decimal points and an empty string fail.
    ''' </summary>
    Function Cell_est_integer_strictement_positif(ByVal my_local_string As String) As Boolean

        Cell_est_integer_strictement_positif = True
        'la cellule est vide
        '-------------------
        If my_local_string.Length = 0 Then
            Cell_est_integer_strictement_positif = False
        End If

        If my_local_string.Length > 12 Then
            Cell_est_integer_strictement_positif = False
        End If

        'il reste de la place dans ma chaine et on test tant que la chaine à analyser n'est pas vide
        If Cell_est_integer_strictement_positif = True And my_local_string.Length > 0 Then

            While Cell_est_integer_strictement_positif = True And my_local_string.Length > 0

                'on recupere le premier caractère pour l'analyser
                '-------------------------------------------------
                premier_caractere_de_la_chaine = my_local_string.Substring(0, 1)
                char_est_chiffre = False
                If premier_caractere_de_la_chaine = "0" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "1" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "2" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "3" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "4" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "5" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "6" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "7" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "8" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "9" Then char_est_chiffre = True

                'on positionne le flag relatif a ce premier caractère a faux si necessaire
                If char_est_chiffre = False Then Cell_est_integer_strictement_positif = False

                'On passe a l'itération suivante
                '------------------------------
                my_local_string = my_local_string.Remove(0, 1)
            End While
        Else
            'la cellule est vide alors c'est pas ok
            Cell_est_integer_strictement_positif = False
        End If

    End Function

    Function Cell_est_valide_et_non_nul(ByVal my_local_string As String) As Boolean
        Cell_est_valide_et_non_nul = False
        If Cell_pas_vide(my_local_string) AndAlso Cell_est_integer_strictement_positif(my_local_string) Then Cell_est_valide_et_non_nul = True
    End Function

    ''' <summary>
    ''' Empty counts as valid here, unlike in Cell_est_valide_et_non_nul.
    ''' </summary>
    Function Cell_est_valide_ou_vide(ByVal my_local_string As String) As Boolean
        'c'est soit un integer ou soit rien
        Cell_est_valide_ou_vide = False
        If Cell_pas_vide(my_local_string) Then
            If Cell_est_integer_strictement_positif(my_local_string) Then Cell_est_valide_ou_vide = True
        Else
            Cell_est_valide_ou_vide = True
        End If
    End Function
#End Region

    ''' <summary>
    ''' Returns the cell as an Integer when it passes the digit test. An empty or non-digit cell
    ''' goes to Proc_warning_critical_and_termination with the row and
    ''' nom_du_fichier_csv_sans_l_extension, and the value stays 0 if control returns.
    ''' </summary>
    Function Function_recupere_integer_strict_positif_cell_line_col(ByVal mon_num_de_ligne_local As Integer, ByVal mon_num_de_colonne_local As Integer) As Integer
        Function_recupere_integer_strict_positif_cell_line_col = 0
        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then
            'le choix existe dans le fichier mais il faut le tester pour l'integer
            If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then
                Function_recupere_integer_strict_positif_cell_line_col = CInt(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local))
            Else
                'Le choix existe mais ce n'est pas un entier
                Proc_warning_critical_and_termination("Line " & CStr(mon_num_de_ligne_local) & " in " & nom_du_fichier_csv_sans_l_extension & " - Required a positive integer value")
            End If
        Else
            'le choix n'existe pas dans le fichier
            Proc_warning_critical_and_termination("Line " & CStr(mon_num_de_ligne_local) & " in " & nom_du_fichier_csv_sans_l_extension & " - Required a positive integer value")
        End If

    End Function

#Region "DEBUT_FONCTION_POUR_LE_ARBO_SVG"
    ''' <summary>
    ''' Each Replace turns a point followed by a digit into a bare point, dropping at least one
    ''' decimal digit per pass, so 22 passes strip fractions up to that length before the point
    ''' itself is removed. "1234.567" becomes "1234", so the value is truncated, not rounded. Only
    ''' "." is handled; a comma-formatted number keeps its fraction.
    ''' </summary>
    Function Supprime_les_decimales_de_la_coordonnee_en_chaine(ByVal ma_coordonnee_xy_en_string As String) As String
        For oulipoupo = 1 To 22
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".0", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".1", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".2", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".3", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".4", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".5", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".6", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".7", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".8", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".9", ".")
        Next
        Supprime_les_decimales_de_la_coordonnee_en_chaine = ma_coordonnee_xy_en_string.Replace(".", "")

    End Function

#End Region


    ''' <summary>
    ''' Scans links whose noeud_row_arrivee_du_row_link equals the argument. It returns the start
    ''' node of the last one that is open to traffic, has both ends reached and passes the cost test
    ''' below, or 0 when none does. Only column 1 of the potentials is read.
    ''' </summary>
    Function Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL(ByVal row_noeud_x_arrivee As Integer) As Integer

        Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = 0
        For row_link_i = 1 To row_max_link

            If noeud_row_arrivee_du_row_link(row_link_i) = row_noeud_x_arrivee Then


                'faux car ds l'analyse de generation le antecedent n'est pas toujours un predecesseur du sucessesseur, aucune consequence sur la simulation (c'est juste la facon dont l'analyse est realisee qui implique ce pb(qui est pas grave tant que pas implique pas dans la phase suivante)
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                    ' A potential at or above cout_gen_trajet_max counts as not reached, the same
                    ' test zone_dest_atteinte uses.
                    If potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then
                        If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then
                            ' Together with the next test, a link is kept only when its cost is
                            ' within the tolerance of the potential rise from its start node
                            ' to its end node.
                            If cout_generalise_troncon_ds_trafic(row_link_i) <= tolerance_cout_gen_parcours_troncon + potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) Then
                                If cout_generalise_troncon_ds_trafic(row_link_i) + tolerance_cout_gen_parcours_troncon >= (potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1)) Then
                                    Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = noeud_row_depart_du_row_link(row_link_i)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Next
    End Function

    Function Fonction_distance_en_m_entre_deux_row_noeuds(ByVal row_noeud_x_depart As Integer, ByVal row_noeud_x_arrivee As Integer) As Integer

        Fonction_distance_en_m_entre_deux_row_noeuds = 0
        pipo_double_1 = noeud(row_noeud_x_arrivee).x_pour_affichage : pipo_double_1 -= noeud(row_noeud_x_depart).x_pour_affichage : pipo_double_1 *= pipo_double_1
        pipo_double_2 = noeud(row_noeud_x_arrivee).y_pour_affichage : pipo_double_2 -= noeud(row_noeud_x_depart).y_pour_affichage : pipo_double_2 *= pipo_double_2
        pipo_double_3 = pipo_double_1 + pipo_double_2 : pipo_double_3 = Sqrt(pipo_double_3)
        ' CInt rounds to the nearest whole number, with halves going to even. Nodes at (0,0) and
        ' (3,4) give 5, and a distance of 2.5 gives 2. This uses display coordinates, not x_qgis
        ' and y_qgis.
        Fonction_distance_en_m_entre_deux_row_noeuds = CInt(pipo_double_3)

    End Function

    Function Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(ByVal mon_row_i_pole_correspondance_local As Integer) As Integer
        Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = 0

        dist_min_en_m = 100000 ' grosse distance
        ' Rows up to row_max_zone are skipped, so zone nodes are never returned. Nodes 100000 or
        ' more away are never picked, and the result is 0 when none is nearer. Strict "<" keeps
        ' the lowest row on a tie.
        For row_i_noeud = row_max_zone + 1 To row_max_noeud
            pipotage_double_1 = ((noeud(row_i_noeud).x_qgis - pole_d_echange(mon_row_i_pole_correspondance_local).x_qgis) ^ 2)
            pipotage_double_2 = ((noeud(row_i_noeud).y_qgis - pole_d_echange(mon_row_i_pole_correspondance_local).y_qgis) ^ 2)
            pipotage_double_4 = Sqrt(pipotage_double_1 + pipotage_double_2)

            If pipotage_double_4 < dist_min_en_m Then
                dist_min_en_m = pipotage_double_4
                Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = row_i_noeud
            End If
        Next
    End Function

    Function Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(ByVal mon_row_i_zone_local As Integer) As Integer
        Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = 0

        ' Same search as for exchange poles, but with a starting distance of 10000000.
        dist_min_en_m = 10000000 ' grosse distance
        For row_i_noeud = row_max_zone + 1 To row_max_noeud
            pipotage_double_1 = ((noeud(row_i_noeud).x_qgis - zone(mon_row_i_zone_local).x_qgis) ^ 2)
            pipotage_double_2 = ((noeud(row_i_noeud).y_qgis - zone(mon_row_i_zone_local).y_qgis) ^ 2)
            pipotage_double_4 = Sqrt(pipotage_double_1 + pipotage_double_2)

            If pipotage_double_4 < dist_min_en_m Then
                dist_min_en_m = pipotage_double_4
                Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = row_i_noeud
            End If
        Next
    End Function

    ''' <summary>
    ''' Turns WKT line geometry into a flat space-separated list of numbers. "LINESTRING (1 2, 3 4)"
    ''' gives "1 2  3 4". A MULTILINESTRING has its parts joined into one list with no marker
    ''' between them. Replace is case-sensitive, and the keyword is removed only in upper case and
    ''' followed by a space.
    ''' </summary>
    Function Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_1_en_string As String) As String

        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("""", "") 'chaine pour guillemet " => """"
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("LINESTRING ", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("MULTI", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("((", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("))", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("(", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(")", "")
        Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_1_en_string.Replace(",", " ")

    End Function

    ''' <summary>
    ''' "POINT (1 2)" gives "1 2". As with links, "POINT" with no following space is not removed.
    ''' </summary>
    Function Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_2_en_string As String) As String

        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("""", "") ' """
        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("POINT ", "")
        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("(", "")
        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(")", "")
        Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_2_en_string.Replace(",", " ")

    End Function

#Region "Function_zonedest_atteinte"

    Function zone_dest_atteinte() As Boolean

        zone_dest_atteinte = False
        ' The destination counts as reached when the zone's node has a potential below
        ' cout_gen_trajet_max in either of the two sub-modes.
        If potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible) < cout_gen_trajet_max Or potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then
            zone_dest_atteinte = True
        End If

    End Function

#End Region

    ''' <summary>
    ''' Reads 120 rows from the embedded text, and column_lang chooses which column fills
    ''' column_folder_text.
    ''' </summary>
    Sub Charge_les_noms_lang_des_repertoires_csv()
        'ajoute le dossier dans le tableau des dossiers
        '----------------------------------------------
        Redim_et_remplit_mon_tableau_a_partir_du_contenu_txt_brut_d_un_fichier_csv_passe_en_ressources_dans_propriete(120, col_arbo, contenu_du_Fichier_folders_name_en_txt)

        For ligne = 1 To 120
            column_folder_text(ligne) = ""
        Next
        For ligne = 1 To 120
            column_folder_text(ligne) = contenu_du_fichier_txt_csv_en_tableau(ligne, column_lang)
        Next

    End Sub

#Region "Procedure_pour_charger_les_messages_d_erreur"
    Sub Charge_les_messages_csv()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\program_parameters\\" & "messages"

    End Sub

#End Region

#Region "Procedure d'allocation des paramètres du programme"


    Sub Charge_les_parametres_de_calcul_du_prog_csv()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\parameters_csv\" & "calcul_parameters"

        If File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) = False Then Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)

        'recupere le fichier des parametres
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " & nom_du_fichier_csv_sans_l_extension & extension_csv)

        'on met toutes les donnees contenus dans le fichier csv dans des variables du code

        colonne = 2 ' l'indice de la colonne concernee

        ' Values 1 to 4 select the iteration and step counts. Any other value leaves both as they
        ' were.
        choix_procedure = Function_recupere_integer_strict_positif_cell_line_col(3, colonne)
        If choix_procedure = 1 Then
            Nbre_d_iterations_max_each_step = 2
            nbre_steps = 1
        End If
        If choix_procedure = 2 Then
            Nbre_d_iterations_max_each_step = 5
            nbre_steps = 1
        End If
        If choix_procedure = 3 Then
            Nbre_d_iterations_max_each_step = 19
            nbre_steps = 1
        End If
        If choix_procedure = 4 Then
            Nbre_d_iterations_max_each_step = 7
            nbre_steps = 3
        End If


        taille_supp_de_fichier_matrice = Function_recupere_integer_strict_positif_cell_line_col(5, colonne)
        cell_string = contenu_du_fichier_txt_csv_en_tableau(9, colonne)
        If Cell_pas_vide(cell_string) Then
            ' CType from String follows the current culture, so the decimal separator the file
            ' needs depends on the machine's regional settings. Non-numeric text raises an
            ' InvalidCastException.
            block_de_flux_OD_min_a_affecter = CType(cell_string, Double)
        Else
            Proc_warning_critical_and_termination("Line " & CStr(9) & " in " & nom_du_fichier_csv_sans_l_extension & " - Required a value")
        End If
        ' Some row numbers here and below come from col_arbo, col_hpm, col_hps and demi_largeur_*
        ' instead of literals, so changing one of those moves which file row is read.
        tps_en_s_de_parcours_min_d_un_troncon_a_vide = Function_recupere_integer_strict_positif_cell_line_col(col_arbo, colonne)
        longueur_max_chemin_parametre = Function_recupere_integer_strict_positif_cell_line_col(col_hpm, colonne)
        nbre_max_troncons = Function_recupere_integer_strict_positif_cell_line_col(col_hps, colonne)
        ' The node cap is derived, not read: 5000 links allow 10000 nodes.
        nbre_max_de_noeuds = 2 * nbre_max_troncons
        num_id_noeud_max_limite = Function_recupere_integer_strict_positif_cell_line_col(15, colonne)
        nbre_max_category = Function_recupere_integer_strict_positif_cell_line_col(17, colonne)

        cout_gen_trajet_max = Function_recupere_integer_strict_positif_cell_line_col(19, colonne)
        ' The file gives this tolerance in tenths, so 15 in the file becomes 1.5.
        tolerance_cout_gen_parcours_troncon = Function_recupere_integer_strict_positif_cell_line_col(demi_largeur_4, colonne) : tolerance_cout_gen_parcours_troncon = tolerance_cout_gen_parcours_troncon / 10
        cout_gener_troncon_max_par_defaut = Function_recupere_integer_strict_positif_cell_line_col(21, colonne)
        coeff_tps_pour_cout_generalise_trajet = Function_recupere_integer_strict_positif_cell_line_col(demi_largeur_5, colonne)
        id_max_categories = Function_recupere_integer_strict_positif_cell_line_col(27, colonne)
        distance_min_entre_2_noeuds_en_metre = Function_recupere_integer_strict_positif_cell_line_col(28, colonne)
        cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie = Function_recupere_integer_strict_positif_cell_line_col(demi_largeur_11, colonne)
    End Sub

#End Region

#Region "DEBUT PROCEDURE POUR LES PARAMETRES DOSSIERS ET SPECIAUX DESIRES _CSV"
    Sub Charge_les_autres_parametres_du_prog_csv()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\parameters_csv\" & "other_parameters"

        If File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) = False Then Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)

        'recupere le fichier des parametres
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " & nom_du_fichier_csv_sans_l_extension & extension_csv)

        'on met toutes les donnees contenus dans le fichier csv dans des variables du code
        '---------------------------------------------------------------------------------

        colonne = 2 ' l'indice de la colonne concernee dans le fichier csv a lire
        num_colonne_du_premier_reseau_dans_fichier_reseau = Function_recupere_integer_strict_positif_cell_line_col(16, colonne)
        num_colonne_du_premier_reseau_dans_fichier_zone = Function_recupere_integer_strict_positif_cell_line_col(17, colonne)

        'recupere les parametres _csv pour l'affichage de _log
        seuil_affichage_des_variations_en_pc = Function_recupere_integer_strict_positif_cell_line_col(27, colonne)       ' 10 => 10%
        seuil_affichage_des_variations_en_debit_min = Function_recupere_integer_strict_positif_cell_line_col(28, colonne)
        y_inverses = Function_recupere_integer_strict_positif_cell_line_col(4, colonne)
        decalage_origine_x_en_m = Function_recupere_integer_strict_positif_cell_line_col(6, colonne)
        decalage_origine_y_en_m = Function_recupere_integer_strict_positif_cell_line_col(7, colonne)
        marge_des_graphes_en_metre = Function_recupere_integer_strict_positif_cell_line_col(8, colonne)
        noeud_isochrone = Function_recupere_integer_strict_positif_cell_line_col(12, colonne)
        seuil_min_tracage_ligne_desir = Function_recupere_integer_strict_positif_cell_line_col(col_hps, colonne)
        coeff_largeur_trait_x = Function_recupere_integer_strict_positif_cell_line_col(19, colonne)

        taille_texte_numero_noeud = Function_recupere_integer_strict_positif_cell_line_col(demi_largeur_4, colonne)
        coeff_largeur_trait_flux = Function_recupere_integer_strict_positif_cell_line_col(21, colonne)
        coeff_taille_noeud = Function_recupere_integer_strict_positif_cell_line_col(22, colonne)


    End Sub

#End Region

End Class
