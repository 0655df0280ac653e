Imports System.Text.RegularExpressions

''' <summary>Load then Run on the example, as a user clicks them; the results stay for the tests.</summary>
Public Class ExampleRun
    Implements IDisposable
    ''' <summary>
    ''' Created with the run, so the example is copied into the program folder before Start, after
    ''' any earlier data folders are removed.
    ''' </summary>
    Public ReadOnly Data As New ExampleRoot()
    Public Session As ProgramSession
    Public Results As String

    ''' <summary>
    ''' prepare edits the copied files before the window starts, so Load reads the changed
    ''' parameters and data.
    ''' </summary>
    Public Sub Start(Optional prepare As Action(Of ExampleRoot) = Nothing)
        If prepare IsNot Nothing Then prepare(Data)
        ' Load parameters and then Run, each followed by a short event pump; the session is kept
        ' for its messages.
        Session = ProgramSession.Run(
            Sub(s)
                s.Click("Button_Load_parameters")
                s.Click("Button_run")
            End Sub)
        ' The results folder is deleted when the data is created, so a run leaves exactly one
        ' run_* folder; Single throws when Run wrote none, or more than one.
        Results = Directory.GetDirectories(Data.PathOf("_out_results"), "run_*").Single()
    End Sub

    ' "row: car truck" of every link of a links_flows file, as the run wrote it.
    Public Function Flows(fileName As String) As String()
        ' Without Singleline the lazy .*? stays on one line, so each match is one feature written
        ' on one line, and \w+ accepts null as well as numbers. A feature with "row": 3 and both
        ' classes null gives "3: null null".
        Return Regex.Matches(File.ReadAllText(Path.Combine(Results, "links_flows", fileName)), """row"": (\d+),.*?""Class_car"": (\w+), ""Class_truck"": (\w+)").
            Cast(Of Match)().Select(Function(m) $"{m.Groups(1)}: {m.Groups(2)} {m.Groups(3)}").ToArray()
    End Function

    ''' <summary>
    ''' Deletes the parameters, data and results folders, including any adjusted matrices written
    ''' into the data folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Data.Dispose()
    End Sub
End Class

''' <summary>
''' An xUnit class fixture, built once for RunTests, so its single CSV run with the example's own
''' parameters feeds both tests; it is disposed after them.
''' </summary>
Public Class CsvRunFixture
    Inherits ExampleRun
    Public Sub New()
        Start()
    End Sub
End Class

Public Class RunTests
    Implements IClassFixture(Of CsvRunFixture)
    ''' <summary>
    ''' Shared by both tests; neither writes to it or to the result files.
    ''' </summary>
    Private ReadOnly run As CsvRunFixture

    ' Each OD pair of the example has one clearly shortest path (README, "The example"); these are
    ' the matrices' trips summed on those paths, cars and trucks.
    Public Shared ReadOnly Scenario1 As String() = {"1: 180 30", "2: 180 30", "3: 100 20", "4: 80 20", "5: 150 30", "6: 140 30", "7: 60 5",
        "8: 70 5", "9: 30 5", "10: 40 5", "11: 40 5", "12: 50 5", "13: 20 5", "14: 20 5"}

    ''' <summary>
    ''' xUnit passes in the one fixture instance created for this class.
    ''' </summary>
    Public Sub New(fixture As CsvRunFixture)
        run = fixture
    End Sub

    <Fact>
    Public Sub Run_on_the_example_writes_the_results_with_the_flows_computed_by_hand()
        Assert.Contains(run.Session.Messages, Function(m) m.Contains("Calculations completed"))
        Assert.True(File.Exists(Path.Combine(run.Results, "parameters_run_2.csv")))
        Assert.DoesNotContain("Length max of path", File.ReadAllText(Directory.GetFiles(run.Results, "log_run_2_*.txt").Single()))
        ' Lanes and bands have the same length here, so both indexes are the same km per km.
        Dim general = File.ReadAllLines(Path.Combine(run.Results, "global_results", "general_results_run_2.csv"))
        ' Substring(8) and Substring(7) drop the "IK_bande" and "IK_voie" labels, so only the
        ' values after them are compared.
        Assert.Equal(general.Single(Function(l) l.StartsWith("IK_bande")).Substring(8), general.Single(Function(l) l.StartsWith("IK_voie")).Substring(7))
        ' The counts layer gives link 1 all vehicles, cars, trucks, its count and the gap.
        Assert.EndsWith(",1,210,180,30,200,10,", File.ReadAllLines(Directory.GetFiles(Path.Combine(run.Results, "links_flows"), "*_count_base.csv").Single())(1))
        ' Scenario 1 on the base network must match the hand totals exactly and in row order.
        Assert.Equal(Scenario1, run.Flows("car_Scen1_Net_Base_mat_2025_APH_run2.geojson"))
        ' Network 2 closes B-C (links 3, 4): 1<->2 traffic moves to B-E-C (links 7 to 10).
        Assert.Equal({"1: 180 30", "2: 180 30", "3: null null", "4: null null", "5: 150 30", "6: 140 30", "7: 160 25", "8: 150 25", "9: 130 25", "10: 120 25"},
                     run.Flows("car_Scen2_Net_Project_mat_2025_APH_run2.geojson").Take(10))
    End Sub

    <Fact>
    Public Sub Scenario_comparison_gives_the_delta_where_either_flow_passes_the_threshold()
        ' Exactly one file may match the diff4 plus red pattern in the delta folder, and it is
        ' read as one feature per line.
        Dim delta = File.ReadAllLines(Directory.GetFiles(Path.Combine(run.Results, "delta"), "*_diff4_plus_red.geojson").Single())
        ' Link 9 carries 42 pcu in the base, under the threshold of 50, and 192 in scenario 2.
        Dim link9 = delta.Single(Function(l) l.Contains("""row"": 9,"))
        ' 192 less 42 gives the 150 added on link 9. It is kept although the base flow is under
        ' the threshold, because the scenario 2 flow is above it.
        Assert.Contains("""D_plus"": 150,", link9)
        Assert.Contains("""D_plus_str"": ""+ 150""", link9)
        ' 150 / 42 is about 3.57, written as + 357 %.
        Assert.Contains("""D_plus_pc"": ""+ 357 %""", link9)
        ' Unchanged links get no delta.
        Assert.Contains("""D_plus_str"": null, ""D_minus_str"": null", delta.Single(Function(l) l.Contains("""row"": 1,")))
    End Sub
End Class

''' <summary>
''' Each test makes its own ExampleRun, so changed parameters and files never reach another test,
''' and Using removes them afterwards.
''' </summary>
Public Class RunOptionTests
    <Fact>
    Public Sub GeoJSON_matrices_give_the_same_flows_as_the_CSV_ones()
        Using run As New ExampleRun()
            run.Start(Sub(d)
                          ' Row 19 holds the matrices folder; pointing it to the GeoJSON folder
                          ' switches the run to the GeoJSON matrices.
                          d.SetParameter(19, 2, "_traffic_model_data/matrices_geojson")
                          ' A zone that the network lacks, with an id above its highest node id.
                          Dim matrix = d.PathOf("_traffic_model_data/matrices_geojson/mat_2025_car_APH.geojson")
                          Dim lines = File.ReadAllLines(matrix).ToList()
                          ' A copy of the sixth line, with origin 99 instead of 1, is inserted
                          ' before it, adding trips from a zone the network lacks. The flows still
                          ' equal Scenario1, so those trips are left out.
                          lines.Insert(5, lines(5).Replace("""zone_O"": 1,", """zone_O"": 99,"))
                          File.WriteAllLines(matrix, lines)
                      End Sub)
            Assert.Equal(RunTests.Scenario1, run.Flows("car_Scen1_Net_Base_mat_2025_APH_run2.geojson"))
        End Using
    End Sub

    <Fact>
    Public Sub A_matrix_zone_missing_from_the_network_is_reported_and_its_trips_left_out()
        Using run As New ExampleRun()
            run.Start(Sub(d)
                          Dim matrix = d.PathOf("_traffic_model_data/matrices_csv/mat_2025_car_APH.csv")
                          ' Adds a column for zone 99: ",99" on the header, ",Z99" on the next
                          ' line, and 5 trips on every other line. A row for origin 99 is then
                          ' appended.
                          Dim lines = File.ReadAllLines(matrix).Select(Function(l, i) l & If(i = 0, ",99", If(i = 1, ",Z99", ",5"))).ToList()
                          lines.Add("99,Z99,,5,5,5,5,0")
                          File.WriteAllLines(matrix, lines)
                      End Sub)
            ' The log lists 99 on the line after the heading for origins it could not place.
            Assert.Contains("Origin(s) : " & vbCrLf & "99 ", File.ReadAllText(Directory.GetFiles(run.Results, "log_run_2_*.txt").Single()))
            Assert.Equal(RunTests.Scenario1, run.Flows("car_Scen1_Net_Base_mat_2025_APH_run2.geojson"))
        End Using
    End Sub

    <Fact>
    Public Sub Arbo_and_calibration_options_write_their_files()
        Using run As New ExampleRun()
            run.Start(Sub(d)
                          ' Four parameter cells are set to 1 before Load; together they give the
                          ' arbo files and the adjusted matrix asserted below.
                          d.SetParameter(39, 2, "1") : d.SetParameter(40, 2, "1")
                          d.SetParameter(41, 2, "1") : d.SetParameter(206, 8, "1")
                      End Sub)
            ' With_arbo is 1 on links 1 and 2.
            Assert.Equal({"arbo_Scen1_Net_Base_mat_2025_APH_run2_car_link_1.geojson", "arbo_Scen1_Net_Base_mat_2025_APH_run2_car_link_2.geojson"},
                         Directory.GetFiles(Path.Combine(run.Results, "arbo_links", "arbo_links_car"), "*Scen1*").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            ' The arbo layer of link 1 gives that link its own flow, cars and trucks.
            Dim arboFlow = Function(mode As String) Regex.Match(File.ReadAllText(Path.Combine(run.Results, "arbo_links", "arbo_links_" & mode, $"arbo_Scen1_Net_Base_mat_2025_APH_run2_{mode}_link_1.geojson")), """row"": 1, ""Q"": (\d+)").Groups(1).Value
            ' The car and truck Q of row 1 in the two arbo layers must rebuild the "1: car truck"
            ' entry of the flows file.
            Assert.Equal(run.Flows("car_Scen1_Net_Base_mat_2025_APH_run2.geojson")(0), $"1: {arboFlow("car")} {arboFlow("truck")}")
            ' The adjusted matrix is written into the data folder, under the CSV matrices folder,
            ' not into the results; Dispose removes it with the data.
            Dim calibrated = run.Data.PathOf("_traffic_model_data/matrices_csv/adjusted_matrix_csv/mat_2025_car_APH.csv")
            Assert.True(File.Exists(calibrated))
        End Using
    End Sub

    <Fact>
    Public Sub A_third_trip_type_on_the_car_sub_class_keeps_the_classes_adding_up_to_all_vehicles()
        Using run As New ExampleRun()
            run.Start(Sub(d)
                          ' Row 208 declares the carbus trip type. The car matrix is then copied
                          ' under that name, so the new type carries trips.
                          d.SetParameter(208, 2, "carbus") : d.SetParameter(208, 3, "100") : d.SetParameter(208, 4, "1")
                          File.Copy(d.PathOf("_traffic_model_data/matrices_csv/mat_2025_car_APH.csv"), d.PathOf("_traffic_model_data/matrices_csv/mat_2025_carbus_APH.csv"))
                      End Sub)
            ' Only digit values match, so a link whose total or class is null would be missed; 14
            ' matches means each of the 14 links has numbers.
            Dim links = Regex.Matches(File.ReadAllText(Path.Combine(run.Results, "links_flows", "all_veh_Scen1_Net_Base_mat_2025_APH_run2.geojson")), """Flow_TV_all"": (\d+),.*?""Class_car"": (\d+), ""Class_truck"": (\d+)")
            Assert.Equal(14, links.Count)
            For Each link As Match In links
                ' Each total must equal cars plus trucks, so the carbus trips are counted within
                ' the two class totals.
                Assert.Equal(CInt(link.Groups(1).Value), CInt(link.Groups(2).Value) + CInt(link.Groups(3).Value))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub A_missing_input_file_is_reported_and_Run_stays_refused()
        Using data As New ExampleRoot()
            ' Row 12 is pointed to a file the example does not have.
            data.SetParameter(12, 2, "_traffic_model_data/missing.geojson")
            Dim session = ProgramSession.Run(
                Sub(s)
                    s.Click("Button_Load_parameters")
                    s.Click("Button_run")
                End Sub)
            Assert.Contains(session.Messages, Function(m) m.Contains("Invalid file : _traffic_model_data/missing.geojson"))
            Assert.Contains(session.Messages, Function(m) m.Contains("Not all parameters are OK"))
            ' The results folder must exist yet hold no run folder, since GetDirectories throws
            ' when the folder is absent.
            Assert.Empty(Directory.GetDirectories(data.PathOf("_out_results")))
        End Using
    End Sub
End Class
