Imports System.Drawing.Drawing2D
Imports System.Math


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button_run_en = New System.Windows.Forms.Button()
        Me.Button_afficher_la_notice = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button_run_fr = New System.Windows.Forms.Button()
        Me.Button_credits = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 16)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Calcul affectation"
        '
        'Button_run_en
        '
        Me.Button_run_en.BackColor = System.Drawing.Color.LightSalmon
        Me.Button_run_en.Location = New System.Drawing.Point(6, 50)
        Me.Button_run_en.Name = "Button_run_en"
        Me.Button_run_en.Size = New System.Drawing.Size(112, 33)
        Me.Button_run_en.TabIndex = 11
        Me.Button_run_en.Text = "Run (En)"
        Me.Button_run_en.UseVisualStyleBackColor = False
        '
        'Button_afficher_la_notice
        '
        Me.Button_afficher_la_notice.BackColor = System.Drawing.Color.LightGray
        Me.Button_afficher_la_notice.Location = New System.Drawing.Point(6, 145)
        Me.Button_afficher_la_notice.Name = "Button_afficher_la_notice"
        Me.Button_afficher_la_notice.Size = New System.Drawing.Size(112, 32)
        Me.Button_afficher_la_notice.TabIndex = 12
        Me.Button_afficher_la_notice.Text = "Afficher la notice"
        Me.Button_afficher_la_notice.UseVisualStyleBackColor = False
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.AcceptsTab = True
        Me.TextBox1.AllowDrop = True
        Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Location = New System.Drawing.Point(132, 10)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(803, 721)
        Me.TextBox1.TabIndex = 13
        '
        'Button_run_fr
        '
        Me.Button_run_fr.BackColor = System.Drawing.Color.LightSalmon
        Me.Button_run_fr.Location = New System.Drawing.Point(6, 96)
        Me.Button_run_fr.Name = "Button_run_fr"
        Me.Button_run_fr.Size = New System.Drawing.Size(112, 33)
        Me.Button_run_fr.TabIndex = 14
        Me.Button_run_fr.Text = "Run (Fr)"
        Me.Button_run_fr.UseVisualStyleBackColor = False
        '
        'Button_credits
        '
        Me.Button_credits.BackColor = System.Drawing.Color.Transparent
        Me.Button_credits.FlatAppearance.BorderSize = 0
        Me.Button_credits.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_credits.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button_credits.Location = New System.Drawing.Point(6, 699)
        Me.Button_credits.Name = "Button_credits"
        Me.Button_credits.Size = New System.Drawing.Size(112, 32)
        Me.Button_credits.TabIndex = 15
        Me.Button_credits.Text = "Credits"
        Me.Button_credits.UseVisualStyleBackColor = False
        '
        'Form1
        '
        Me.AllowDrop = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(934, 767)
        Me.Controls.Add(Me.Button_credits)
        Me.Controls.Add(Me.Button_run_fr)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button_afficher_la_notice)
        Me.Controls.Add(Me.Button_run_en)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.[Show]
        Me.Text = "Portable Q-Traf"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' Stores the manual path in the shared variable la_notice rather than a local, then shows a
    ''' warning that points the user to the manual.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_afficher_la_notice.Click
        ' The manual path is the parent folder plus a backslash and notice.txt, so a folder value
        ' that already ends in a backslash gives a doubled separator.
        la_notice = dossier_parent_identifie & "\" & "notice.txt"
        ' The message is a fixed English string whatever language the run buttons last selected
        ' through column_lang.
        Proc_warning_non_critical_without_termination("See the Users Manual")
    End Sub

    ''' <summary>
    ''' column_lang is a shared variable, so the value set here stays in place after the run and
    ''' later code sees the language last chosen.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_run_en.Click
        'lance le run en anglais
        column_lang = 2
        ' column_lang is set just before this call. The English button uses 2 and the French
        ' button uses 3.
        Programme_principal()
    End Sub

    ''' <summary>
    ''' The assignment must come before the call, or a value left by an earlier English run would
    ''' carry over.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_run_fr.Click
        'lance le run en français
        column_lang = 3
        ' Same run as the English button, differing only in column_lang.
        Programme_principal()

    End Sub


End Class
