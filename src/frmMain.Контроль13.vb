' Checks forest-culture report tables in an OleDb database for totals that fall below the sum of
' their parts, and appends each violation, in Russian, to the text log named by fileErrors.
' n_Контроль_13 runs all queries on one connection. It first ends the notepad this window opened
' on the log and writes a separator. When all districts are selected, it reports how many
' districts of the chosen region have data and whether region rows outside the listed culture
' codes exist. It then runs the region checks, with a 0.3 tolerance in тыс.га, and the district
' checks, with no tolerance in га. The grouped checks run once per dictionary column, and the
' fields lesn, isDirty and lesn_sName2 carry state from check to check until isKolLes is set at
' the end.
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments. It reads the region and district from the two combo boxes and writes
    ''' only to the log and to the fields isKolLes, isDirty and codeSub. A district value of "*"
    ''' turns on the two load checks. The ratio checks run whatever is selected, and their SQL has
    ''' no filter on region, so they cover every region and district in the tables.
    ''' </summary>
    Private Sub n_Контроль_13()
        ' Keys are column names spliced into each check's SQL, and values are labels whose {0}
        ' takes the unit. With 14 entries, each grouped check runs 14 queries, one per column, so
        ' the eight grouped checks issue 112 queries.
        Dim dictLesNasag As New Dictionary(Of String, String) From {
        {"ЛесНасажденияВсегоПО", "Всего площадь лесных культур по данным предыдущего отчёта, {0}"},
        {"НесомкнувшиесяВсегоПО", "несомкнувшиеся культуры, {0}"},
        {"ЛесНасажденияПГ", "отнесенные к землям, занятым лесными насаждениями, {0}"},
        {"ПогиблоПГ", "погибло, {0}"},
        {"ВырубленоПГ", "вырублено, {0}"},
        {"ЛесНасажденияПринято", "принято, отнесенные к землям, занятым лесными насаждениями, {0}"},
        {"НесомкнувшиесяПринято", "принято, несомкнувшихся, {0}"},
        {"ЛесНасажденияПередано", "передано, отнесенные к землям, занятым лесными насаждениями, {0}"},
        {"НесомкнувшиесяПередано", "передано, несомкнувшихся, {0}"},
        {"ПроведеноЛВМероприятий", "проведено лесовосстановительных мероприятий, {0}"},
        {"ЛесНасаждения", "отнесенные к землям, занятым лесными насаждениями, {0}"},
        {"НесомкнувшиесяВсего", "несомкнувшиеся, всего, {0}"},
        {"НесомкнувшиесяНеуд", "несомкнувшиеся, в том числе неудовлетворительные, {0}"},
        {"Списано", "списано, {0}"}
        }

        ' Cleared first, so a run that throws or writes nothing after the load count leaves it
        ' False; only the test at the end sets it.
        isKolLes = False
        ' The Using block disposes the connection even if a query throws partway through the
        ' checks.
        Using conn As New OleDb.OleDbConnection(String.Format(strConnBD, strBD))

            conn.Open()

            ' Holds the last region or district name written as a header; starting empty makes
            ' sure the first message gets one.
            Dim lesn As String = ""
            codeSub = ""
            ' ready and comm are reused for every query in turn, and each new command replaces the
            ' previous one.
            Dim ready As String
            Dim comm As OleDb.OleDbCommand

            ' Runs only when the log file already exists. Only the notepad that this window opened
            ' on the log is ended; other notepads keep running.
            If System.IO.File.Exists(fileErrors) Then
                Dim proc() = System.Diagnostics.Process.GetProcessesByName("notepad")
                For Each p In proc
                    If procNotepad IsNot Nothing AndAlso Not procNotepad.HasExited AndAlso p.Id = procNotepad.Id Then p.Kill()
                Next
            End If

            ' "-".PadLeft(30, "-"c) gives a line of 30 dashes. This is the only WriterTXT
            ' call whose last argument is False; every later call passes True.
            WriterTXT(fileErrors, "-".PadLeft(30, "-"c), False)

            ' Reset so the first message of this run, whichever check emits it, is preceded by one
            ' timestamp line; every message sets it back to True.
            isDirty = False
            ' {0} is the number of districts with data and {1} the number listed for the region.
            Dim lesn_sName1 = "Загружено {0} из {1} лесничеств."
            Dim lesn_sName2 = ""
            ' The load-completeness check and the region-rows check run only when "*" is selected.
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then

                ' The RIGHT JOIN keeps every district listed for the region, and Is Null on the
                ' data side leaves only districts with no row in Данные_13ГЛР. So sqlCount is the
                ' number of districts without data.
                ready = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " & _
                                    "FROM Данные_13ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & _
                                    "WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_13ГЛР.КодЛесничества) Is Null));"
                comm = New OleDb.OleDbCommand(ready, conn)
                ' OleDb binds "?" placeholders by position, so the parameter name is ignored and
                ' only the order of AddWithValue calls matters.
                comm.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                ' Count always returns one row, so ExecuteScalar yields a number, 0 when every
                ' district has data; the load message is written only when it is above 0.
                Dim sqlCount As Integer = CInt(comm.ExecuteScalar)
                If sqlCount > 0 Then
                    ' Returns the region's name and the count of all its districts in the
                    ' dictionary table, grouped by name, so one row is expected for one region
                    ' code.
                    ready = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " & _
                                        "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & _
                                        "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) " & _
                                        "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"
                    comm = New OleDb.OleDbCommand(ready, conn)
                    comm.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                    Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                    While reader.Read

                        If Not isDirty Then
                            ' "HH" is a 24-hour hour, so 14:05:00 is written as 14:05:00.
                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        End If

                        ' A header, a blank line and the name in upper case, is written only when
                        ' the name differs from the previous one, so consecutive messages about
                        ' the same region or district share one header.
                        If lesn <> reader(0).ToString Then
                            lesn = reader(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                        End If

                        ' Loaded equals all minus missing: with 12 districts listed and sqlCount =
                        ' 3, the line reads "Загружено 9 из 12 лесничеств."
                        WriterTXT(fileErrors, String.Format(lesn_sName1, reader(1) - sqlCount, reader(1).ToString), True)

                        ' lesn_sName2 records the template of the latest message, and the final
                        ' test compares it with lesn_sName1 to tell a load-count message from any
                        ' later one.
                        lesn_sName2 = lesn_sName1
                        isDirty = True
                    End While

                    reader.Close()
                End If
            End If

            Dim lesfond_sName = "Не загружены данные PPP_lesfond."
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' Selects the region's rows in Данные_13ГЛР_суб whose КодЛесКультуры is outside
                ' the listed codes.
                ready = "SELECT D.КодСубъектаРФ, D.КодЛесКультуры " & _
                                       "FROM Данные_13ГЛР_суб as D " & _
                                       "WHERE (((D.КодСубъектаРФ)=?) AND ((D.КодЛесКультуры) Not In ('130', '160','230','330','500','510','520','530')));"
                comm = New OleDb.OleDbCommand(ready, conn)
                comm.Parameters.AddWithValue("@КодСубъектаРФ", cmbox_СубъектРФ.SelectedValue.ToString)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                ' Rows are counted by reading them all, because only whether any exist matters;
                ' zero means no such rows, and the "not loaded" message is written.
                Dim numberLesfond As Integer = 0
                While reader.Read
                    numberLesfond += 1
                End While
                reader.Close()

                If numberLesfond = 0 Then
                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    ' The region name comes from the in-memory table in ds, because the query
                    ' returned no row to read it from; the first matching name is used.
                    Dim T_Query = (From r_ In ds.Tables("Словарь_СубъектовРФ") Where r_.Field(Of String)("КодСубъектаРФ") = cmbox_СубъектРФ.SelectedValue.ToString Select r_.Field(Of String)("НаименованиеСубъектаРФ")).ToList
                    Dim nameSub As String = T_Query(0)

                    ' Compares with the name the load-count step may have written, so a region
                    ' already headed there gets no second header.
                    If lesn <> nameSub Then
                        lesn = nameSub
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, nameSub.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, lesfond_sName, True)

                    lesn_sName2 = lesfond_sName
                    isDirty = True

                End If
            End If

            'для таблицы Сп_ЛесКультуры_13
            'Строка 10 >= Сумма(11-12-13-14-15-16)
            Dim razdel1_sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                "Sum(IIf([КодСтроки]='10',[{0}],0)) AS res1, " & _
                                "Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0))  AS res2 " & _
                              "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " & _
                              "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                              "HAVING (((Sum(IIf([КодСтроки]='10',[{0}],0)))+ 0.3<" & _
                                        "Sum(IIf([КодСтроки]='11' Or [КодСтроки]='12' Or [КодСтроки]='13' Or [КодСтроки]='14' Or [КодСтроки]='15' Or [КодСтроки]='16',[{0}],0))));"
            ' {0} is the column label filled with its unit, {1} the row-10 total, {2} the sum of
            ' rows 11 to 16, and {3} the unit again.
            Dim razdel1_name = " В графе '{0}' строка 10 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 11+12+13+14+15+16 ({2} {3})."

            ' HAVING reports a region only when the total plus 0.3 is below the sum of its parts.
            ' With row 10 = 5.0 and parts summing to 5.2, the test 5.3 < 5.2 is false and nothing
            ' is written; parts of 5.4 give 5.3 < 5.4 and a message. IIf adds 0 for rows of other
            ' codes.
            For Each pair In dictLesNasag

                ' String.Format puts the column name into all three {0} places, because an OleDb
                ' parameter can carry a value but not a column name.
                ready = String.Format(razdel1_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                ' No parameters are bound: the query has no filter on the selected region, so it
                ' covers every region present in Данные_13ГЛР_суб, with the region name as group
                ' key and column 0.
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    ' isDirty stays True after the first message, so the timestamp appears at most
                    ' once per run.
                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    ' The label's {0} is filled with "тыс.га" first, and then the whole label goes
                    ' into the template's {0}.
                    WriterTXT(fileErrors, String.Format(razdel1_name, String.Format(pair.Value, "тыс.га"), reader(1).ToString, reader(2).ToString, "тыс.га"), True)

                    lesn_sName2 = razdel1_name
                    isDirty = True
                End While

                ' The reader is closed before the next command runs, because an OleDb connection
                ' cannot execute a command while another reader on it is open.
                reader.Close()
            Next

            'для таблицы Сп_ЛесКультуры_13
            'Строка 20 >= Сумма(21-22-23-24)
            Dim razdel2_sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                "Sum(IIf([КодСтроки]='20',[{0}],0)) AS res1, " & _
                                "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))  AS res2 " & _
                              "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " & _
                              "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                              "HAVING (((Sum(IIf([КодСтроки]='20',[{0}],0)))+ 0.3<" & _
                                        "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))));"
            ' Same layout as the row-10 template, for row 20 against rows 21 to 24.
            Dim razdel2_name = " В графе '{0}' строка 20 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} {3})."

            ' Same 0.3 tolerance: row 20 = 2.0 with rows 21 to 24 summing to 2.25 is not reported,
            ' while a sum of 2.4 is.
            For Each pair In dictLesNasag

                ready = String.Format(razdel2_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel2_name, String.Format(pair.Value, "тыс.га"), reader(1).ToString, reader(2).ToString, "тыс.га"), True)

                    lesn_sName2 = razdel2_name
                    isDirty = True
                End While

                reader.Close()
            Next

            'для таблицы Сп_ЛесКультуры_13
            'Строка 30 >= Сумма(31-32-33-34)
            Dim razdel3_sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                "Sum(IIf([КодСтроки]='30',[{0}],0)) AS res1, " & _
                                "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))  AS res2 " & _
                              "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " & _
                              "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                              "HAVING (((Sum(IIf([КодСтроки]='30',[{0}],0)))+ 0.3<" & _
                                        "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))));"
            ' Row 30 against rows 31 to 34, in the same template layout.
            Dim razdel3_name = " В графе '{0}' строка 30 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} {3})."

            ' Row 30 = 1.1 with parts of 1.5 gives 1.4 < 1.5, so the region is written once for
            ' that column.
            For Each pair In dictLesNasag

                ready = String.Format(razdel3_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel3_name, String.Format(pair.Value, "тыс.га"), reader(1).ToString, reader(2).ToString, "тыс.га"), True)

                    lesn_sName2 = razdel3_name
                    isDirty = True
                End While

                reader.Close()
            Next

            'для таблицы Сп_ЛесКультуры_13
            'строка 50 >= (51+52+53)
            Dim razdel4_sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                "Sum(IIf([КодСтроки]='50',[{0}],0)) AS res1, " & _
                                "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0))  AS res2 " & _
                              "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " & _
                              "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                              "HAVING (((Sum(IIf([КодСтроки]='50',[{0}],0)))+ 0.3<" & _
                                        "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0))));"
            ' Row 50 against rows 51 to 53, in the same template layout.
            Dim razdel4_name = " В графе '{0}' строка 50 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} {3})."

            ' With row 50 = 0 and rows 51 to 53 = 0.3, the test 0.3 < 0.3 is false and nothing is
            ' written, so an excess of exactly 0.3 is not reported.
            For Each pair In dictLesNasag

                ready = String.Format(razdel4_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel4_name, String.Format(pair.Value, "тыс.га"), reader(1).ToString, reader(2).ToString, "тыс.га"), True)

                    lesn_sName2 = razdel4_name
                    isDirty = True
                End While

                reader.Close()
            Next

            'для таблицы Сп_ЛесКультуры_13
            'строка 13 >= Сумма(23)
            Dim razdel5_sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, " & _
                                "Sum(IIf([КодСтроки]='13',[{0}],0)) AS res1, " & _
                                "Sum(IIf([КодСтроки]='23',[{0}],0))  AS res2 " & _
                              "FROM (Данные_13ГЛР_суб INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР_суб.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " & _
                              "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                              "HAVING (((Sum(IIf([КодСтроки]='13',[{0}],0)))+ 0.3<" & _
                                        "Sum(IIf([КодСтроки]='23' ,[{0}],0))));"
            ' Compares single rows: row 13 is the total here and row 23 the part.
            Dim razdel5_name = " В графе '{0}' строка 13 ({1} {3}) должна быть БОЛЬШЕ или РАВНА строки 23 ({2} {3})."

            ' Row 13 = 0.5 with row 23 = 0.9 gives 0.8 < 0.9, so it is reported.
            For Each pair In dictLesNasag

                ready = String.Format(razdel5_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel5_name, String.Format(pair.Value, "тыс.га"), reader(1).ToString, reader(2).ToString, "тыс.га"), True)

                    lesn_sName2 = razdel5_name
                    isDirty = True
                End While

                reader.Close()
            Next

            ' графа 'Проведено лесовосстановительных мероприятий' должна быть больше
            ' или равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано'
            ready = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Сп_ЛесКультуры_13.КодСтроки, " & _
                        "Данные_13ГЛР_суб.ПроведеноЛВМероприятий, [ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано] AS сумма" & _
                         " FROM (Сп_ЛесКультуры_13 INNER JOIN Данные_13ГЛР_суб ON Сп_ЛесКультуры_13.КодЛесКультуры = Данные_13ГЛР_суб.КодЛесКультуры) INNER JOIN Словарь_СубъектовРФ ON Данные_13ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ" & _
                         " WHERE ((([ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано])>[ПроведеноЛВМероприятий]));"

            ' {0} is КодСтроки of the offending row, {1} its ПроведеноЛВМероприятий, {2} the
            ' computed sum, and {3} the unit.
            Dim razdel6_name = "Графа 'проведено лесовосст. меропр,' в  строке {0}  ({1} {3}) должна быть БОЛЬШЕ или РАВНА равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} {3})."
            ' Unlike the grouped checks, this query tests each row on its own, with a strict > and
            ' no tolerance, and again with no filter on region. In SQL a Null in any of the three
            ' added columns makes the sum Null, so such a row fails the WHERE and is not reported.
            comm = New OleDb.OleDbCommand(ready, conn)

            ' reader1 is declared here and reused for the district version of this check further
            ' down.
            Dim reader1 As OleDb.OleDbDataReader = comm.ExecuteReader()
            While reader1.Read

                If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                If lesn <> reader1(0).ToString Then
                    lesn = reader1(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, reader1(0).ToString.ToUpper, True)
                End If

                WriterTXT(fileErrors, String.Format(razdel6_name, reader1(1).ToString, reader1(2).ToString, reader1(3).ToString, "тыс.га"), True)

                lesn_sName2 = razdel6_name
                isDirty = True
            End While
            reader1.Close()

            'для таблицы Данные_13ГЛР
            'строка 20 >= Сумма(21-22-23-24)

            Dim razdel22_sql = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " & _
                                        "Sum(IIf([КодСтроки]='20',[{0}],0)) AS res1, " & _
                                        "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0))  AS res2 " & _
                        "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " & _
                        "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                        "HAVING (((Sum(IIf([КодСтроки]='20',[{0}],0))-" & _
                                            "Sum(IIf([КодСтроки]='21' Or [КодСтроки]='22' Or [КодСтроки]='23' Or [КодСтроки]='24',[{0}],0)))<0));"
            ' Same layout as the region template, but the values are summed per district.
            Dim razdel22_name = " В графе '{0}' строка 20 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 21+22+23+24 ({2} {3})."

            ' The district checks group by region and district name, so districts that share a name
            ' across regions are checked apart. Any excess is reported, with no tolerance: a total of
            ' 10 with parts of 10.01 is reported. Values and labels use "га".
            For Each pair In dictLesNasag

                ready = String.Format(razdel22_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                ' Each returned row is one district failing this column, so a district can appear
                ' once per failing column; successive messages share one header.
                While reader.Read


                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    ' "га" replaces "тыс.га" in both the label and the unit of the values.
                    WriterTXT(fileErrors, String.Format(razdel22_name, String.Format(pair.Value, "га"), reader(1).ToString, reader(2).ToString, "га"), True)

                    lesn_sName2 = razdel22_name
                    isDirty = True

                End While

                reader.Close()
            Next


            'для таблицы Данные_13ГЛР
            'строка 30 >= Сумма(31-32-33-34)

            Dim razdel33_sql = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " & _
                                        "Sum(IIf([КодСтроки]='30',[{0}],0)) AS res1, " & _
                                        "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0))  AS res2 " & _
                        "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " & _
                        "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                        "HAVING (((Sum(IIf([КодСтроки]='30',[{0}],0))-" & _
                                        "Sum(IIf([КодСтроки]='31' Or [КодСтроки]='32' Or [КодСтроки]='33' Or [КодСтроки]='34',[{0}],0)))<0));"
            ' Row 30 against rows 31 to 34 per district.
            Dim razdel33_name = " В графе '{0}' строка 30 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 31+32+33+34 ({2} {3})."


            ' A district with row 30 = 4 and parts summing to 3.5 gives 0.5, which is not below 0,
            ' so it passes; parts of 4.2 give −0.2 and a message.
            For Each pair In dictLesNasag

                ready = String.Format(razdel33_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel33_name, String.Format(pair.Value, "га"), reader(1).ToString, reader(2).ToString, "га"), True)

                    lesn_sName2 = razdel33_name
                    isDirty = True

                End While

                reader.Close()
            Next

            'для таблицы Данные_13ГЛР
            'строка 50 >= Сумма(51-52-53)

            Dim razdel44_sql = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " & _
                                        "Sum(IIf([КодСтроки]='50',[{0}],0)) AS res1, " & _
                                        "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53' ,[{0}],0))  AS res2 " & _
                                "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " & _
                                "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                                "HAVING (((Sum(IIf([КодСтроки]='50',[{0}],0))-" & _
                                        "Sum(IIf([КодСтроки]='51' Or [КодСтроки]='52' Or [КодСтроки]='53',[{0}],0)))<0));"
            ' Row 50 against rows 51 to 53 per district.
            Dim razdel44_name = " В графе '{0}' строка 50 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 51+52+53 ({2} {3})."

            ' Row 50 = 7 with rows 51 to 53 = 7 gives 0 and passes; the check fails only on a
            ' negative difference.
            For Each pair In dictLesNasag

                ready = String.Format(razdel44_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel44_name, String.Format(pair.Value, "га"), reader(1).ToString, reader(2).ToString, "га"), True)

                    lesn_sName2 = razdel44_name
                    isDirty = True

                End While

                reader.Close()
            Next

            'для таблицы Данные_13ГЛР
            'строка 13 >= Сумма(23)

            Dim razdel55_sql = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, " & _
                                        "Sum(IIf([КодСтроки]='13',[{0}],0)) AS res1, " & _
                                        "Sum(IIf([КодСтроки]='23',[{0}],0))  AS res2 " & _
                                "FROM (Данные_13ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры " & _
                                "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                                "HAVING (((Sum(IIf([КодСтроки]='13',[{0}],0))-" & _
                                        "Sum(IIf([КодСтроки]='23' ,[{0}],0)))<0));"
            ' Row 13 against row 23 per district.
            Dim razdel55_name = " В графе '{0}' строка 13 ({1} {3}) должна быть БОЛЬШЕ или РАВНА строкb 23 ({2} {3})."

            ' Row 13 = 2 with row 23 = 2.5 gives −0.5, so the district is written.
            For Each pair In dictLesNasag

                ready = String.Format(razdel55_sql, pair.Key)
                comm = New OleDb.OleDbCommand(ready, conn)
                Dim reader As OleDb.OleDbDataReader = comm.ExecuteReader()

                While reader.Read

                    If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                    If lesn <> reader(0).ToString Then
                        lesn = reader(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, reader(0).ToString.ToUpper, True)
                    End If

                    WriterTXT(fileErrors, String.Format(razdel55_name, String.Format(pair.Value, "га"), reader(1).ToString, reader(2).ToString, "га"), True)

                    lesn_sName2 = razdel55_name
                    isDirty = True

                End While

                reader.Close()
            Next

            ' графа 'Проведено лесовосстановительных мероприятий' должна быть больше
            ' или равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано'
            ready = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сп_ЛесКультуры_13.КодСтроки, " & _
                        "Данные_13ГЛР.ПроведеноЛВМероприятий, [ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано] AS сумма" & _
                         " FROM (Данные_13ГЛР INNER JOIN Сп_ЛесКультуры_13 ON Данные_13ГЛР.КодЛесКультуры = Сп_ЛесКультуры_13.КодЛесКультуры) INNER JOIN Словарь_Лесничеств ON (Данные_13ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_13ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)" & _
                         " WHERE ((([ЛесНасаждения]+[НесомкнувшиесяВсего]+[Списано])>[ПроведеноЛВМероприятий]));"

            ' District version of the carried-out-measures check: each row is tested alone,
            ' labelled with the district name, and values are in га.
            Dim razdel66_name = "Графа 'проведено лесовосст. меропр,' в  строке {0}  ({1} {3}) должна быть БОЛЬШЕ или РАВНА равна сумме граф 'переведено в покрытые', 'несомкнув.-всего' и 'списано' ({2} {3})."
            comm = New OleDb.OleDbCommand(ready, conn)
            ' reader1 was closed above and now receives a new reader; the closed one is not
            ' reopened.
            reader1 = comm.ExecuteReader()
            While reader1.Read

                If Not isDirty Then WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)

                If lesn <> reader1(0).ToString Then
                    lesn = reader1(0).ToString
                    WriterTXT(fileErrors, "", True)
                    WriterTXT(fileErrors, reader1(0).ToString.ToUpper, True)
                End If

                WriterTXT(fileErrors, String.Format(razdel66_name, reader1(1).ToString, reader1(2).ToString, reader1(3).ToString, "га"), True)

                lesn_sName2 = razdel66_name
                isDirty = True
            End While
            reader1.Close()

            'ОБЯЗАТЕЛЬНЫЙ кон
            If lesn_sName2 <> lesn_sName1 And lesn_sName2 <> "" Then
                ' True only when some message other than the load count was written. If only
                ' "Загружено 9 из 12" was written, lesn_sName2 equals lesn_sName1 and it stays
                ' False. If nothing was written, lesn_sName2 is "" and it also stays False. Any
                ' later message makes it True.
                isKolLes = True
            End If

            ' Closes explicitly before the Using block disposes the same connection.
            conn.Close()
        End Using

    End Sub

End Class
