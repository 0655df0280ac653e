<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartAndLoadTests
    <Fact>
    Public Sub Start_shows_the_window_and_builds_the_tab_panels()
        ' The asserts run inside the body on the UI thread; a failing one is caught there and
        ' thrown again by Run as the inner exception.
        ProgramSession.Run(
            Sub(s)
                Assert.True(s.Window.Visible)
                Assert.Equal("Vers 1.408 mars 2026", s.Window.Controls.Find("Label_version", True)(0).Text)
                ' Both panels are filled when the window is built, before any Load.
                Assert.True(s.Window.dynamicPanel_Parameters_Files_1.Controls.Count > 10)
                Assert.True(s.Window.dynamicPanel_Curves_6.Controls.Count > 10)
            End Sub)
    End Sub

    <Fact>
    Public Sub Load_without_parameters_file_creates_an_empty_one_and_warns()
        Dim folder = Path.Combine(Application.StartupPath, "_Q-Traf_parameters")
        ' There is no ExampleRoot here: the parameters folder is removed by hand so that Load
        ' finds no file, and it is removed again at the end.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Dim session = ProgramSession.Run(Sub(s) s.Click("Button_Load_parameters"))
        ' Load creates the missing file empty, at 0 bytes.
        Assert.Equal(0L, New FileInfo(Path.Combine(folder, "parameters.csv")).Length)
        Assert.Contains(session.Messages, Function(m) m.Contains("There is no ""parameters.csv"" file"))
        Assert.Contains(session.Messages, Function(m) m.Contains("Some invalid parameters"))
        Assert.False(session.Window.parameters_checked_and_ok_bool)
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Load_reads_checks_and_shows_the_example_parameters()
        Using data As New ExampleRoot()
            Dim session = ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    Assert.Equal("_traffic_model_data/links.geojson", s.Window.Controls.Find("Tab_control_010_002", True)(0).Text)
                    Assert.Contains("Run number : 1", s.Window.Controls.Find("TextBox_text_log_AhAh", True)(0).Text)
                End Sub)
            ' The example loads with no message box at all.
            Assert.Empty(session.Messages)
            Assert.True(session.Window.parameters_checked_and_ok_bool)
            Assert.Equal(2, session.Window.nbre_de_scenarios)
        End Using
    End Sub

    <Fact>
    Public Sub Load_reads_a_comma_decimal_and_reports_a_sub_class_coefficient_that_is_no_number()
        Using data As New ExampleRoot()
            ' SetParameter quotes the value, so 1,5 stays one cell, and Load reads the comma as
            ' the decimal sign, giving 1.5.
            data.SetParameter(283, 2, "1,5")
            Dim session = ProgramSession.Run(Sub(s) s.Click("Button_Load_parameters"))
            Assert.Empty(session.Messages)
            Assert.Equal(1.5, session.Window.power_weight_of_i)
        End Using
        Using data As New ExampleRoot()
            ' A word in row 192, column 6 fails the coefficient check, and the whole parameter set
            ' is marked not OK.
            data.SetParameter(192, 6, "one")
            Dim session = ProgramSession.Run(Sub(s) s.Click("Button_Load_parameters"))
            Assert.Contains(session.Messages, Function(m) m.Contains("Invalid coeff pce in Sub Class Vehicle"))
            Assert.False(session.Window.parameters_checked_and_ok_bool)
        End Using
    End Sub
End Class
