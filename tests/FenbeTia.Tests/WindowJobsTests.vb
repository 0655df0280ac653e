''' <summary>
''' Checks the window's own jobs: saving typed values, the language and speed-unit switches, tab
''' changes, help image viewers, path pickers, and the credits and notice buttons. Each test drives
''' the window through ProgramSession, using clicks, text set on named controls and protected event
''' methods called by reflection. It then reads the window's fields, or the saved parameters file
''' through SavedCell. Tests that run two sessions show that a value saved in one comes back through
''' Load in the next. Every test but the last wraps its work in an ExampleRoot, so saved files never
''' outlive a test.
''' </summary>
Public Class WindowJobsTests
    ''' <summary>
    ''' Row and column count from 1, as in SetParameter. The cell is returned raw, quotes included,
    ''' after a split on commas only.
    ''' </summary>
    Private Shared Function SavedCell(data As ExampleRoot, row As Integer, column As Integer) As String
        Return File.ReadAllLines(data.PathOf("_Q-Traf_parameters/parameters.csv"))(row - 1).Split(","c)(column - 1)
    End Function

    <Fact>
    Public Sub Save_writes_what_was_typed_keeps_the_old_file_and_Load_shows_it()
        Using data As New ExampleRoot()
            Dim before = File.ReadAllText(data.PathOf("_Q-Traf_parameters/parameters.csv"))
            Dim session = ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' The value is typed straight into the tab's text box, and Save must take it
                    ' from there.
                    s.Find("Tab_control_282_002").Text = "6"
                    s.Click("Button_Save")
                    ' This is changed after Save and never saved, so the Load that follows must
                    ' bring 6 back from the file.
                    s.Find("Tab_control_282_002").Text = "9"
                    s.Click("Button_Load_parameters")
                    Assert.Equal("6", s.Find("Tab_control_282_002").Text)
                End Sub)
            Assert.Empty(session.Messages)
            Assert.Equal("""6""", SavedCell(data, 282, 2))
            ' Save keeps the file it replaces as parameters_old_1.csv, with unchanged text.
            Assert.Equal(before, File.ReadAllText(data.PathOf("_Q-Traf_parameters/parameters_old_1.csv")))
            ' The window's iteration maximum follows the value loaded last.
            Assert.Equal(6, session.Window.Nbre_d_iterations_max)
        End Using
    End Sub

    <Fact>
    Public Sub Save_rechecks_and_reports_a_bad_value_typed_in_a_tab()
        Using data As New ExampleRoot()
            Dim session = ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' Not a number, so the recheck that Save runs fails and warns.
                    s.Find("Tab_control_282_002").Text = "abc"
                    s.Click("Button_Save")
                End Sub)
            Assert.Contains(session.Messages, Function(m) m.Contains("Some invalid parameters"))
            Assert.False(session.Window.parameters_checked_and_ok_bool)
        End Using
    End Sub

    <Fact>
    Public Sub Language_switches_labels_and_period_and_is_saved_and_restored()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' Checking the radio button switches the label and the period text at once,
                    ' before any Save.
                    CType(s.Find("RadioButton_Fr"), RadioButton).Checked = True
                    Assert.Equal("HPM", s.Find("Label_033_003").Text)
                    Assert.Equal("HPM", s.Window.periode_hpm_hps_jo_as_string)
                    s.Click("Button_Save")
                End Sub)
            ' Save writes the French choice as 2 in row 2, and a new session then restores it
            ' through Load.
            Assert.Equal("""2""", SavedCell(data, 2, 2))
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    Assert.True(CType(s.Find("RadioButton_Fr"), RadioButton).Checked)
                    Assert.Equal("HPM", s.Find("Label_033_003").Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Speed_unit_switches_the_speed_label_and_is_saved_and_restored()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' Miles per hour relabels the speed column at once. Save writes it as 0 in row
                    ' 3, and Load in the next session restores both the button and the unit flag.
                    CType(s.Find("RadioButton_mih"), RadioButton).Checked = True
                    Assert.Equal("Free-flow Speed (mi/h)", s.Find("Label_227_004").Text)
                    s.Click("Button_Save")
                End Sub)
            Assert.Equal("""0""", SavedCell(data, 3, 2))
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    Assert.True(CType(s.Find("RadioButton_mih"), RadioButton).Checked)
                    Assert.False(s.Window.speed_in_kph_unit)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Tab_change_keeps_what_was_typed()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    Dim tabs = CType(s.Find("TabControl1"), TabControl)
                    ' The value is typed on the Calculation tab, and then that tab is left.
                    ' Leaving it copies the text into the parameters array with no Save.
                    tabs.SelectedTab = tabs.TabPages("TabPage_Calculation")
                    s.Find("Tab_control_282_002").Text = "7"
                    tabs.SelectedTab = tabs.TabPages("TabPage_Curves")
                    Assert.Equal("7", s.Window.var_array_parameters_string(282, 2))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Help_labels_open_their_image_window_which_pans_and_zooms()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    Dim titles As New List(Of String)
                    For Each panel In {s.Window.dynamicPanel_Parameters_Files_1, s.Window.dynamicPanel_Parameters_Vehicles_3, s.Window.dynamicPanel_Curves_6}
                        ' ToList comes first because each click opens a window. Help labels are
                        ' named HelpLabel_ and carry text longer than one character but no image,
                        ' unlike the folder icons.
                        For Each help In panel.Controls.OfType(Of Label)().Where(Function(l) l.Name.StartsWith("HelpLabel_") AndAlso l.Image Is Nothing AndAlso l.Text.Length > 1).ToList()
                            ProgramSession.ClickOn(help)
                            ' No events are pumped after the click, so the close timer has not run
                            ' and the help window just opened is still the last open form.
                            Dim window = Application.OpenForms.Cast(Of Form)().Last()
                            titles.Add(window.Text)
                            ' Each viewer holds a 1200 x 900 image in a picture box inside its
                            ' first control.
                            Assert.Equal(New Size(1200, 900), window.Controls(0).Controls.OfType(Of PictureBox)().Single().Image.Size)
                        Next
                    Next
                    ' The titles follow the panel order, then each panel's control order.
                    Assert.Equal({"LINKS geojson file structure", "ZONES geojson file structure", "P+R geojson file structure", "MATRIX file structure",
                                  "VEHICLES data structure", "Matrix file name description", "Time(Flow) curves"}, titles)

                    ' Answering True makes the close timer keep every window, so the last viewer,
                    ' Time(Flow) curves, stays open for the mouse checks.
                    s.Answer = Function(f) True
                    Dim viewer = Application.OpenForms.Cast(Of Form)().Last()
                    Dim scroll = CType(viewer.Controls(0), Panel)
                    Dim image = scroll.Controls.OfType(Of PictureBox)().Single()
                    ' Calls the picture box's protected mouse methods, which raise its handlers as
                    ' a real mouse would.
                    Dim raise = Sub(name As String, e As MouseEventArgs) GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(image, {e})
                    raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 300, 300, 0))
                    raise("OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 200, 250, 0))
                    raise("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 200, 250, 0))
                    ' Dragging from (300, 300) to (200, 250) moves by (-100, -50), and the panel
                    ' reports the resulting scroll as this negative AutoScrollPosition.
                    Assert.Equal(New Point(-100, -50), scroll.AutoScrollPosition)
                    raise("OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 200, 250, 120))
                    ' One wheel notch, a delta of 120, scales the image by 1.1, so 1200 x 900
                    ' becomes 1320 x 990.
                    Assert.Equal(New Size(1320, 990), image.Size)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Pickers_put_the_chosen_path_relative_to_the_program_folder_in_the_parameters_and_the_tab()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' Folder icons are the labels with an image, keyed by their integer Tag; each
                    ' Tag is one below the parameters row it fills.
                    Dim icons = s.Window.dynamicPanel_Parameters_Files_1.Controls.OfType(Of Label)().Where(Function(l) l.Image IsNot Nothing).ToDictionary(Function(l) CInt(l.Tag))
                    Dim chosen = {New With {.Icon = 9, .Row = 10, .Path = "_traffic_model_data/zones.geojson"},
                                  New With {.Icon = 11, .Row = 12, .Path = "_traffic_model_data/links.geojson"},
                                  New With {.Icon = 13, .Row = 14, .Path = "_traffic_model_data/zones.geojson"},
                                  New With {.Icon = 18, .Row = 19, .Path = "_traffic_model_data/matrices_geojson"},
                                  New With {.Icon = 20, .Row = 21, .Path = "_traffic_model_data"}}
                    For Each c In chosen
                        ' The dialog gets an absolute path, but the asserts expect it stored
                        ' relative to the program folder, with forward slashes.
                        s.ChooseInNextDialog(data.PathOf(c.Path))
                        ProgramSession.ClickOn(icons(c.Icon))
                        Assert.Equal(c.Path, s.Window.var_array_parameters_string(c.Row, 2))
                        ' The tab control's name pads the row to three digits, so row 19 gives
                        ' Tab_control_019_002.
                        Assert.Equal(c.Path, s.Find("Tab_control_" & c.Row.ToString("D3") & "_002").Text)
                    Next
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_in_the_matrices_folder_picker_keeps_the_window_and_the_configured_folder()
        Using data As New ExampleRoot()
            ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    ' No answer is given, so the dialog is closed as by Cancel.
                    ProgramSession.ClickOn(s.Window.dynamicPanel_Parameters_Files_1.Controls.OfType(Of Label)().Single(Function(l) l.Image IsNot Nothing AndAlso CInt(l.Tag) = 18))
                    ' The window stays open, and row 19 keeps the example's CSV matrices folder in
                    ' both the array and its tab.
                    Assert.True(s.Window.Visible)
                    Assert.Equal("_traffic_model_data/matrices_csv", s.Window.var_array_parameters_string(19, 2))
                    Assert.Equal("_traffic_model_data/matrices_csv", s.Find("Tab_control_019_002").Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Credits_and_Notice_show_their_messages()
        ' No ExampleRoot is used; both buttons are clicked without any Load.
        Dim session = ProgramSession.Run(
            Sub(s)
                s.Click("Button_credits")
                s.Click("Button_afficher_la_notice")
            End Sub)
        ' Exactly two boxes are opened, kept in the order the buttons were clicked.
        Assert.Equal(2, session.Messages.Count)
        Assert.Contains("Designer Programmer", session.Messages(0))
        Assert.Contains("Users manual not found", session.Messages(1))
    End Sub
End Class
