''' <summary>
''' Tests the main window against a real database. Each test builds a fresh SQLite file from the
''' schema script, two regions, their units, code dictionaries and its own data rows. It points the
''' module's strBD, fileErrors and ds at that file, opens the form, and then picks a region and unit
''' and clicks a check button. The assertions read the log the check wrote. Because the window and
''' its checks use these module globals and isKolLes, Открыть must reset them before each frmMain is
''' made.
''' </summary>
Public Class frmMainTests

    ' Makes the database from src/ГЛР.sql with two regions and their units and the given rows, and
    ' opens the main window on it.
    Private Shared Function Открыть(rows As String) As frmMain
        ' A random folder per call gives each test its own database and log, so one test's rows or
        ' findings never reach another.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        strBD = IO.Path.Combine(folder, "ГЛР.mdb")
        fileErrors = IO.Path.Combine(folder, "Errors.txt")
        ' A new DataSet keeps Fill from adding rows to dictionary tables left over from an earlier
        ' test.
        ds = New DataSet
        ' The file keeps the .mdb name but holds SQLite. The program's OleDbConnection opens it
        ' through Mono.Data.Sqlite by its Data Source.
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & strBD)
            conn.Open()
            ' The schema script is read from the working folder. The caller's rows come last in
            ' the same command text, so they can use the region and unit codes inserted just
            ' before them. Region 01 gets three units and region 02 gets one.
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(IO.File.ReadAllText("ГЛР.sql") &
                    "INSERT INTO Словарь_СубъектовРФ VALUES ('01', 'Адыгея'), ('02', 'Башкортостан');" &
                    "INSERT INTO Словарь_Лесничеств VALUES ('01', '1', 'Майкопское'), ('01', '2', 'Гиагинское'), ('01', '3', 'Кошехабльское'), ('02', '1', 'Уфимское');" &
                    "INSERT INTO Сп_СпособЛВ_12 VALUES ('100', '100'), ('101', '101'), ('110', '110'), ('112', '112'), ('114', '114'), ('116', '116');" &
                    "INSERT INTO Сп_ЛесКультуры_13 VALUES ('20', '20'), ('21', '21'), ('22', '22');" & rows, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim form As New frmMain
        ' Showing the form raises its Load, which reads the dictionaries from the file just
        ' written and fills the combo boxes.
        form.Show()
        Return form
    End Function

    ' Chooses the region and the unit, clicks the button and returns the log it wrote.
    Private Shared Function Контроль(form As frmMain, button As Button, region As String, unit As String) As String
        ' The region is set first because the unit list is rebuilt from the chosen region, as the
        ' first test shows.
        form.cmbox_СубъектРФ.SelectedValue = region
        form.cmbox_Лесничество.SelectedValue = unit
        ' PerformClick runs the check synchronously, so the log is complete when it is read. Each
        ' click rewrites the log, which the second assertion of the unit count test relies on.
        button.PerformClick()
        Return IO.File.ReadAllText(fileErrors)
    End Function

    <Fact>
    Public Sub Lists_regions_and_the_chosen_regions_units()
        Using form = Открыть("")
            Dim names = Function(box As ComboBox) box.Items.Cast(Of DataRowView).Select(Function(r) r(box.DisplayMember).ToString).ToArray
            Assert.Equal({"Адыгея", "Башкортостан"}, names(form.cmbox_СубъектРФ))
            form.cmbox_СубъектРФ.SelectedValue = "01"
            ' The unit list starts with "*", which the checks take as all units of the region.
            Assert.Equal({"*", "Майкопское", "Гиагинское", "Кошехабльское"}, names(form.cmbox_Лесничество))
            form.cmbox_СубъектРФ.SelectedValue = "02"
            Assert.Equal({"*", "Уфимское"}, names(form.cmbox_Лесничество))
        End Using
    End Sub

    <Fact>
    Public Sub Control12_counts_loaded_units_only_for_all_units()
        Using form = Открыть("INSERT INTO Данные_12ГЛР (КодСубъектаРФ, КодЛесничества, КодСЛ) VALUES ('01', '1', '100'), ('01', '2', '100');")
            ' Region 01 has rows for units 1 and 2 of its three, so choosing "*" logs 2 of 3.
            ' Choosing a single unit logs no count.
            Assert.Contains("Загружено 2 из 3 лесничеств.", Контроль(form, form.btn_Контроль12, "01", "*"))
            Assert.DoesNotContain("Загружено", Контроль(form, form.btn_Контроль12, "01", "1"))
        End Using
    End Sub

    ' A unit of the same name in another region is checked apart.
    <Fact>
    Public Sub Control12_reports_a_unit_row_over_its_parent_by_more_than_0_3()
        ' For Майкопское, 5.4 − 5.0 = 0.4 is past 0.3 and is reported. For Гиагинское, 5.3 − 5.0 =
        ' 0.3 is not. The 1.0 row of region 02's Майкопское must not be mixed into region 01's.
        Using form = Открыть("INSERT INTO Словарь_Лесничеств VALUES ('02', '2', 'Майкопское');" &
                             "INSERT INTO Данные_12ГЛР (КодСубъектаРФ, КодЛесничества, КодСЛ, ЛЗВГари) VALUES " &
                             "('01', '1', '100', 5.0), ('01', '1', '101', 5.4), ('01', '2', '100', 5.0), ('01', '2', '101', 5.3), ('02', '2', '100', 1.0);")
            Dim log = Контроль(form, form.btn_Контроль12, "01", "1")
            Assert.Contains("МАЙКОПСКОЕ" & Environment.NewLine & " В графе 'гари, га' строка 100 (5 га) должна быть БОЛЬШЕ или РАВНА строки 101 (", log)
            Assert.DoesNotContain("ГИАГИНСКОЕ", log)
        End Using
    End Sub

    <Fact>
    Public Sub Control12_reports_a_region_row_110_under_its_parts_with_no_allowance()
        ' 4 + 3 + 3.1 = 10.1 is over 10 by only 0.1 and is still reported. The finding appears for
        ' region 02 even though region 01 is chosen.
        Using form = Открыть("INSERT INTO Данные_12ГЛР_суб (КодСубъектаРФ, КодСЛ, НЗБолота) VALUES " &
                             "('02', '110', 10.0), ('02', '112', 4.0), ('02', '114', 3.0), ('02', '116', 3.1);")
            Dim log = Контроль(form, form.btn_Контроль12, "01", "1")
            Assert.Contains("БАШКОРТОСТАН", log)
            Assert.Contains(" В графе 'болота, тыс.га' строка 110 (10 тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 (", log)
        End Using
    End Sub

    <Fact>
    Public Sub Control12_without_violations_leaves_only_the_dash_line()
        Using form = Открыть("INSERT INTO Данные_12ГЛР (КодСубъектаРФ, КодЛесничества, КодСЛ, ЛЗВГари) VALUES ('01', '1', '100', 5.0), ('01', '1', '101', 5.0);")
            ' Equal rows 100 and 101 pass, so the log holds nothing but the closing line of 30
            ' dashes.
            Assert.Equal(New String("-"c, 30) & Environment.NewLine, Контроль(form, form.btn_Контроль12, "01", "1"))
        End Using
    End Sub

    <Fact>
    Public Sub Control13_reports_a_region_without_lesfond_data()
        Using form = Открыть("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры) VALUES ('01', '130'), ('01', '530'), ('02', '20');")
            Assert.Contains("Не загружены данные PPP_lesfond.", Контроль(form, form.btn_Контроль13, "01", "*"))
            Assert.DoesNotContain("PPP_lesfond", Контроль(form, form.btn_Контроль13, "02", "*"))
        End Using
    End Sub

    ' Units of the same name in two regions are checked apart, and row 13 is checked against
    ' row 23 alone.
    <Fact>
    Public Sub Control13_sums_regions_with_a_0_3_allowance_and_units_without()
        ' For regions, 5.3 − 5.0 = 0.3 stays within the allowance, while 5.2 + 0.2 = 5.4 is 0.4
        ' over and is reported. For units, Майкопское's 10.1 over 10 is reported with no
        ' allowance, and equal values are not. In unit 3, row 13 (1) is compared only with row 23
        ' (2), not with row 32.
        Using form = Открыть("INSERT INTO Словарь_Лесничеств VALUES ('02', '2', 'Майкопское');" &
                             "INSERT INTO Сп_ЛесКультуры_13 VALUES ('13', '13'), ('23', '23'), ('32', '32');" &
                             "INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, Списано) VALUES " &
                             "('01', '20', 5.0), ('01', '21', 5.3), ('02', '20', 5.0), ('02', '21', 5.2), ('02', '22', 0.2);" &
                             "INSERT INTO Данные_13ГЛР (КодСубъектаРФ, КодЛесничества, КодЛесКультуры, Списано) VALUES " &
                             "('01', '1', '20', 10.0), ('01', '1', '21', 10.1), ('01', '2', '20', 10.0), ('01', '2', '21', 10.0), ('02', '2', '20', 1.0), " &
                             "('01', '3', '13', 1.0), ('01', '3', '23', 2.0), ('01', '3', '32', 5.0);")
            Dim log = Контроль(form, form.btn_Контроль13, "01", "1")
            Assert.DoesNotContain("АДЫГЕЯ", log)
            Assert.Contains("БАШКОРТОСТАН" & Environment.NewLine & " В графе 'списано, тыс.га' строка 20 (5 тыс.га) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 (", log)
            Assert.Contains("МАЙКОПСКОЕ" & Environment.NewLine & " В графе 'списано, га' строка 20 (10 га) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 (", log)
            Assert.DoesNotContain("ГИАГИНСКОЕ", log)
            Assert.Contains(" В графе 'списано, га' строка 13 (1 га) должна быть БОЛЬШЕ или РАВНА строкb 23 (2 га).", log)
        End Using
    End Sub

    <Fact>
    Public Sub Control13_reports_rows_where_measures_are_under_their_outcome()
        ' Region 01 has 3 = 1 + 1 + 1 and passes. Region 02 has 2 < 3 and is reported.
        Using form = Открыть("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры, ПроведеноЛВМероприятий, ЛесНасаждения, НесомкнувшиесяВсего, Списано) VALUES " &
                             "('01', '20', 3, 1, 1, 1), ('02', '20', 2, 1, 1, 1);")
            Dim log = Контроль(form, form.btn_Контроль13, "01", "1")
            Assert.DoesNotContain("АДЫГЕЯ", log)
            Assert.Contains("БАШКОРТОСТАН" & Environment.NewLine & "Графа 'проведено лесовосст. меропр,' в  строке 20  (2 тыс.га) должна быть БОЛЬШЕ или РАВНА равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' (3 тыс.га).", log)
        End Using
    End Sub

    <Fact>
    Public Sub Control13_sets_isKolLes_only_for_findings_past_the_unit_count()
        ' With region 01 and "*", the only finding is the count of 1 of 3, and isKolLes stays
        ' False. Region 02 has no rows in either table, and the check must then write some other
        ' finding, which sets it.
        Using form = Открыть("INSERT INTO Данные_13ГЛР_суб (КодСубъектаРФ, КодЛесКультуры) VALUES ('01', '20');" &
                             "INSERT INTO Данные_13ГЛР (КодСубъектаРФ, КодЛесничества, КодЛесКультуры) VALUES ('01', '1', '20');")
            Assert.Contains("Загружено 1 из 3 лесничеств.", Контроль(form, form.btn_Контроль13, "01", "*"))
            Assert.False(isKolLes)
            Контроль(form, form.btn_Контроль13, "02", "*")
            Assert.True(isKolLes)
        End Using
    End Sub

    ' Each check ends only the Notepad that the window opened, not another one that runs.
    <Fact>
    Public Sub Controls_leave_other_notepads_running()
        Using form = Открыть("")
            ' /bin/sleep copied under the name notepad runs as a process of that name. Its exit
            ' code 0 after two seconds shows that the check did not end it.
            Dim other = IO.Path.Combine(IO.Path.GetDirectoryName(fileErrors), "notepad")
            IO.File.Copy("/bin/sleep", other)
            ' The log file exists and is empty before the first check runs.
            IO.File.WriteAllText(fileErrors, "")
            For Each button In {form.btn_Контроль12, form.btn_Контроль13}
                Dim running = Process.Start(other, "2")
                Контроль(form, button, "01", "*")
                running.WaitForExit()
                Assert.Equal(0, running.ExitCode)
            Next
        End Using
    End Sub

End Class
