''' <summary>
''' Checks that the network loader turns a links file and a zones GeoJSON file into the window's
''' node, link, connector, arbo, calibration and mode-access tables. WriteNetwork overwrites the two
''' example files with three links and two zones, with or without a Net_02 field. LoadNetwork then
''' sets two parameter cells, starts the window on its STA thread, clicks Load parameters and calls
''' the loader's part-6 method directly, and returns the session. Each test first builds its data
''' through ExampleRoot, so the files land in the program folder, and it reads the window's fields
''' after the session has closed.
''' </summary>
Public Class LinksLoaderTests
    ''' <summary>
    ''' Opening of a FeatureCollection in the EPSG 2154 projection, up to the open features array;
    ''' the writers close the array and the object themselves.
    ''' </summary>
    Private Const Header As String = "{" & vbLf & """type"": ""FeatureCollection""," & vbLf & """name"": ""t""," & vbLf &
        """crs"": { ""type"": ""name"", ""properties"": { ""name"": ""urn:ogc:def:crs:EPSG::2154"" } }," & vbLf & """features"": [" & vbLf

    Private Shared Function Feature(properties As String, coordinates As String) As String
        ' The coordinates come in as the points of one line, and the two bracket pairs make them
        ' the single part of a MultiLineString.
        Return "{ ""type"": ""Feature"", ""properties"": { " & properties & " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ [ " & coordinates & " ] ] } }"
    End Function

    ' The links of links-loader.md §3.5 on the example's categories (20, 30) and modes (1 car, 2 truck).
    Private Shared Sub WriteNetwork(data As ExampleRoot, withNet02 As Boolean)
        ' With withNet02 False the Net_02 key is left out entirely rather than written as null,
        ' which is what the missing-field test needs.
        Dim net2 = Function(v As String) If(withNet02, ", ""Net_02"": " & v, "")
        ' Link 1 has a Length, With_arbo 1 and a real count. Link 2 has no Length and only an
        ' estimated count, and it runs back over link 1's ends. Link 3 starts at link 1's end and,
        ' on Net_01, is open to mode 2 only.
        Dim links = {
            Feature("""Row_id"": 1, ""Length"": 285, ""Category"": 20, ""With_arbo"": 1, ""Aph_count"": 850, ""Aph_est"": null, ""Net_01"": ""12""" & net2("""1"""),
                    "[ 651010.4, 6862005.2 ], [ 651150.0, 6862020.7 ], [ 651290.0, 6862003.1 ]"),
            Feature("""Row_id"": 2, ""Length"": null, ""Category"": 20, ""With_arbo"": null, ""Aph_count"": null, ""Aph_est"": 400, ""Net_01"": ""12""" & net2("null"),
                    "[ 651290.0, 6862003.1 ], [ 651010.4, 6862005.2 ]"),
            Feature("""Row_id"": 3, ""Length"": 147, ""Category"": 30, ""With_arbo"": null, ""Aph_count"": null, ""Aph_est"": null, ""Net_01"": ""2""" & net2("""2"""),
                    "[ 651290.0, 6862003.1 ], [ 651290.5, 6862150.0 ] ")}
        ' Features are joined with a comma and a newline, then the array and the object are
        ' closed, so the file is valid JSON.
        File.WriteAllText(data.PathOf("_traffic_model_data/links.geojson"), Header & String.Join("," & vbLf, links) & vbLf & "]" & vbLf & "}" & vbLf)
        ' The two zones, ids 1 and 2, are points near the west and east ends of link 1, and both
        ' are open on the two networks.
        File.WriteAllText(data.PathOf("_traffic_model_data/zones.geojson"), Header &
            "{ ""type"": ""Feature"", ""properties"": { ""Id"": 1, ""Net_01"": ""12"", ""Net_02"": ""12"" }, ""geometry"": { ""type"": ""Point"", ""coordinates"": [ 650990.0, 6862000.0 ] } }," & vbLf &
            "{ ""type"": ""Feature"", ""properties"": { ""Id"": 2, ""Net_01"": ""12"", ""Net_02"": ""12"" }, ""geometry"": { ""type"": ""Point"", ""coordinates"": [ 651300.0, 6861990.0 ] } }" & vbLf & "]" & vbLf & "}" & vbLf)
    End Sub

    ''' <summary>
    ''' Cells (40, 2) and (41, 2) are set to 1 before the window starts, so Load reads them with the
    ''' rest of the example parameters.
    ''' </summary>
    Private Shared Function LoadNetwork(data As ExampleRoot) As ProgramSession
        data.SetParameter(40, 2, "1")
        data.SetParameter(41, 2, "1")
        Return ProgramSession.Run(
            Sub(s)
                s.Click("Button_Load_parameters")
                ' The loader step is called straight on the window after Load, so no Run is needed
                ' and the tables stay as the loader left them.
                s.Window.Programme_Part_6_de_7_charge_reseaux_et_centroides()
            End Sub)
    End Function

    <Fact>
    Public Sub Loader_builds_the_nodes_links_and_connectors_of_the_file()
        Using data As New ExampleRoot()
            WriteNetwork(data, True)
            Dim w = LoadNetwork(data).Window
            ' Zones in node rows 1-2 with their ids; the link ends, cut to the metre, in rows 3-5.
            Assert.Equal(5, w.row_max_noeud)
            ' Ids follow the rows: the two zones keep ids 1 and 2, and the three link ends get ids
            ' 3 to 5.
            Assert.Equal(5, w.num_id_noeud_max)
            ' Each node is written as id:x,y:is-zone, so one comparison covers the ids, the
            ' truncated coordinates and the zone flag.
            Dim nodes = Enumerable.Range(1, 5).Select(Function(r) $"{w.Nodes(r).id_noeud}:{w.Nodes(r).x_qgis},{w.Nodes(r).y_qgis}:{w.Nodes(r).est_une_zone}")
            ' Trace: 651010.4, 6862005.2 becomes 651010, 6862005, and 651290.5 becomes 651290.
            ' Link 2's ends match link 1's, so three distinct ends give three nodes.
            Assert.Equal({"1:650990,6862000:True", "2:651300,6861990:True", "3:651010,6862005:False", "4:651290,6862003:False", "5:651290,6862150:False"}, nodes)
            Assert.Equal(3, w.row_max_des_links_hors_connecteurs)
            ' Zone 1 at (650990, 6862000) is about 21 m from node 3 and about 300 m from node 4.
            ' Zone 2 at (651300, 6861990) is about 16 m from node 4. These give the connector
            ' pairs 1-3 and 2-4.
            Assert.Equal(7, w.row_max_link_dont_connecteurs)
            ' Each link reads id:start-node-row>end-node-row:length:is-connector. Link 2's two
            ' points differ by 279.6 m in x and 2.1 m in y, about 279.6 m in all, given as 280.
            Dim links = Enumerable.Range(1, 7).Select(Function(r) $"{w.link_1_fixe(r).id_link}:{w.noeud_row_depart_du_row_link(r)}>{w.noeud_row_arrivee_du_row_link(r)}:{w.link_1_fixe(r).longueur_en_m}:{w.link_1_fixe(r).est_connecteur_virtuel}")
            ' Link 2 has no Length: its polyline gives 280 m. Each zone gets a connector to its
            ' nearest node and one back, 100 m long.
            Assert.Equal({"1:3>4:285:False", "2:4>3:280:False", "3:4>5:147:False", "4:1>3:100:True", "5:3>1:100:True", "6:2>4:100:True", "7:4>2:100:True"}, links)
            ' The vertex count and the geometry text come from the file as written, with its
            ' decimals, not from the truncated node coordinates.
            Assert.Equal(3, w.link_1_fixe(1).vertices_count)
            Assert.Equal("[ [ 651010.4, 6862005.2 ], [ 651150.0, 6862020.7 ], [ 651290.0, 6862003.1 ] ]", w.link_1_fixe(1).string_coord_geojson)
            ' Arbo and calibration lists: With_arbo 1 on link 1; counts 850 (real) and 400 (estimate).
            Assert.Equal(1, w.nombre_d_arbo)
            Assert.Equal(1, w.row_link_de_l_arbo(1))
            ' Counts are read under the same first index that the access test varies by network;
            ' here link 1 is read at 2 and link 2 at 1.
            Assert.Equal(850, w.link_2_suite(2, 1).comptages_a_utiliser)
            Assert.Equal(400, w.link_2_suite(1, 2).comptages_a_utiliser)
            ' Link 2 has no Aph_count, so its Aph_est of 400 is used. Link 3 has neither, which
            ' leaves two calibration links.
            Assert.Equal(2, w.nombre_total_de_links_de_calage)
        End Using
    End Sub

    <Fact>
    Public Sub Net_digits_open_exactly_their_modes_and_a_missing_field_leaves_links_closed()
        Using data As New ExampleRoot()
            WriteNetwork(data, True)
            Dim w = LoadNetwork(data).Window
            ' For rows 1 to 3 on network s, each entry is: open to mode 1, open to mode 2, open to
            ' traffic at all.
            Dim access = Function(s As Integer) String.Join(" ", Enumerable.Range(1, 3).Select(Function(r) $"{w.link_ouvert_au_sub_parent(s, r, 1)},{w.link_ouvert_au_sub_parent(s, r, 2)},{w.link_2_suite(s, r).est_ouvert_a_la_circulation_des_veh_VL_PL}"))
            ' Network 1: Net_01 "12" opens links 1 and 2 to both modes, and "2" opens link 3 to
            ' mode 2 only.
            Assert.Equal("True,True,True True,True,True False,True,True", access(1))
            ' Network 2: "1" opens link 1 to mode 1 only, null closes link 2 entirely, and "2"
            ' again opens link 3 to mode 2 only.
            Assert.Equal("True,False,True False,False,False False,True,True", access(2))
        End Using
        Using data As New ExampleRoot()
            WriteNetwork(data, False)
            Dim session = LoadNetwork(data)
            ' The missing field is reported in a message box that the session keeps, and loading
            ' goes on.
            Assert.Contains(session.Messages, Function(m) m.Contains("File ""Links"" without ""Net_02"" field"))
            ' No link is open to either mode on network 2, while network 1 is left as its own
            ' field sets it.
            Assert.False(Enumerable.Range(1, 3).Any(Function(r) session.Window.link_ouvert_au_sub_parent(2, r, 1) Or session.Window.link_ouvert_au_sub_parent(2, r, 2)))
            Assert.True(session.Window.link_ouvert_au_sub_parent(1, 1, 1))
        End Using
    End Sub
End Class
