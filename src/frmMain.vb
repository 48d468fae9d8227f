' Runs consistency checks on form-12 forest land data through an OleDb connection and writes each
' violation to the error text file, grouped under the name of the region or forestry unit
' concerned. The method first stops the tracked Notepad instance if the error file exists and
' writes a separator line. When "*" is selected it reports how many units of the chosen region
' have data loaded. It then runs three families of checks, first on the region-level table and
' then on the unit-level table: parent row against sub-row with a 0.3 tolerance, row 110 against
' 112+114+116, and row 111 against 113+115+117. Two pieces of state are shared by every loop:
' isDirty, so the timestamp is written only before the first message, and forest, so a name
' heading is written only when the name changes.
Imports System.Data.OleDb
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only ever assigned an empty string in the code shown.
    ''' </summary>
    Private codeSub As String
    ''' <summary>
    ''' True once any line has been written after the separator; every reporting loop checks it to
    ''' decide whether the timestamp line still has to be written.
    ''' </summary>
    Private isDirty As Boolean
    ''' <summary>
    ''' Compared by process Id, so only this tracked Notepad instance is killed and other Notepad
    ''' windows are left open.
    ''' </summary>
    Private procNotepad As Process
    ''' <summary>
    ''' Its SelectedValue supplies the region code used as the query parameter for the loaded-units
    ''' count.
    ''' </summary>
    Public WithEvents cmbox_СубъектРФ As ComboBox
    ''' <summary>
    ''' A SelectedValue of "*" turns on the loaded-units report; any other value skips it.
    ''' </summary>
    Public WithEvents cmbox_Лесничество As ComboBox

    ''' <summary>
    ''' Builds each query by substituting row codes and a column name into SQL text, then reads
    ''' every row the HAVING clause lets through as one violation line.
    ''' </summary>
    Private Sub n_Контроль_12()
        ' Keys are data column names, placed into the SQL as the bracketed column; values are
        ' captions whose {0} later receives the unit "тыс. га" or "га". All nine columns are
        ' checked in every loop.
        Dim DictElements As New Dictionary(Of String, String) From _
               {
                   {"ЛЗВГари", "гари, {0}"},
                   {"ЛЗВПогибшие", "погибшие лесные насаждения, {0}"},
                   {"ЛЗВВырубки", "вырубки, {0}"},
                   {"ЛЗВПрогалины", "прогалины, пустыри, {0}"},
                   {"ЛЗВЛесовосстановлениеИтого", "фонд лесовосстановления, итого, {0}"},
                   {"НЗБолота", "болота, {0}"},
                   {"НЗПески", "пески, {0}"},
                   {"НЗПрочие", "прочие земли, {0}"},
                   {"НЗИтого", "Нелесные земли, всего, {0}"}
               }
        Dim DictElements2 As New Dictionary(Of String, String) From _
                {
                    {"ОбщаяПлощадьЛесов", "Общая площадь лесов, {0}"},
                    {"ЛЗПокрытые", "Покрытые, всего, {0}"}
                }

        ' forest holds the last heading written and is shared by all loops, including the move
        ' from region names to unit names.
        Dim forest, sql, sqlForest, sqlSubject, msgText, msgText1 As String, sqlCount As Integer
        Dim DictCodeStrok As Dictionary(Of String, String)
        Dim dataread As OleDbDataReader, cmd12 As OleDbCommand

        ' Each reader is closed before the next command runs on this same connection, because
        ' ADO.NET allows only one open reader per connection. Using disposes the connection even
        ' if a query throws.
        Using conn As New OleDbConnection(String.Format(strConnBD, strBD))
            conn.Open()
            forest = ""

            codeSub = ""
            ' Placeholders: {0} is the parent row code, {1} its sub-row and {2} the column name. A
            ' unit is reported only when the sub-row exceeds the parent by more than 0.3. For
            ' example, 100 = 5.0 and 101 = 5.4 differ by 0.4 and are reported, while 5.3 differs
            ' by exactly 0.3 and is not. Grouping is by region and name, so units that share a
            ' name across regions are checked apart.
            sqlForest = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Sum(IIf([КодСтроки]='{0}',[{2}],0)) AS res1, Sum(IIf([КодСтроки]='{1}',[{2}],0)) AS res2 " & _
                    "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " & _
                    "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                    "HAVING (((Sum(IIf([КодСтроки]='{1}',[{2}],0))-Sum(IIf([КодСтроки]='{0}',[{2}],0)))>0.3));"
            ' Uses the same {0}/{1}/{2} placeholders and 0.3 tolerance as sqlForest, but reads the
            ' region-level table and groups by region name only.
            sqlSubject = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Sum(IIf([КодСтроки]='{0}',[{2}],0)) AS res1, Sum(IIf([КодСтроки]='{1}',[{2}],0)) AS res2 " & _
                    "FROM (Словарь_СубъектовРФ INNER JOIN Данные_12ГЛР_суб ON Словарь_СубъектовРФ.КодСубъектаРФ = Данные_12ГЛР_суб.КодСубъектаРФ) INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ " & _
                    "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & _
                    "HAVING (((Sum(IIf([КодСтроки]='{1}',[{2}],0))-Sum(IIf([КодСтроки]='{0}',[{2}],0)))>0.3));"
            ' Each key is a parent row code ({0}) and its value is the sub-row ({1}) that must not
            ' exceed it; there are fourteen pairs.
            DictCodeStrok = New Dictionary(Of String, String) From {
            {"100", "101"},
            {"110", "111"},
            {"112", "113"},
            {"114", "115"},
            {"116", "117"},
            {"120", "121"},
            {"122", "123"},
            {"124", "125"},
            {"130", "131"},
            {"132", "133"},
            {"140", "141"},
            {"142", "143"},
            {"200", "201"},
            {"300", "301"}
        }

            ' Only a Notepad process whose Id matches procNotepad and that has not exited is
            ' killed.
            If IO.File.Exists(fileErrors) Then
                Dim ps() As Process = Process.GetProcessesByName("notepad")
                For Each p As Process In ps
                    If procNotepad IsNot Nothing AndAlso Not procNotepad.HasExited AndAlso p.Id = procNotepad.Id Then p.Kill()
                Next
            End If
            ' Writes a line of 30 dashes. This is the only call that passes False; every later
            ' write passes True.
            WriterTXT(fileErrors, "-".PadLeft(30, "-"c), False)
            ' Reset here so the first violation found in this run writes the timestamp first.
            isDirty = False
            msgText = "Загружено {0} из {1} лесничеств."
            If cmbox_Лесничество.SelectedValue.ToString = "*" Then
                ' The RIGHT JOIN keeps every unit in the dictionary, and the Is Null test counts
                ' those of the chosen region that have no data rows.
                sql = "SELECT Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                      "FROM Данные_12ГЛР RIGHT JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " &
                      "WHERE (((Словарь_Лесничеств.КодСубъектаРФ)=?) AND ((Данные_12ГЛР.КодЛесничества) Is Null));"

                cmd12 = New OleDbCommand(sql, conn)
                cmd12.Parameters.AddWithValue("?", cmbox_СубъектРФ.SelectedValue.ToString)
                ' The scalar result is converted to Integer on assignment.
                sqlCount = cmd12.ExecuteScalar

                ' The total is queried only when at least one unit is missing. For example, a
                ' region with 40 units, 3 of them missing, prints "Загружено 37 из 40".
                If sqlCount > 0 Then
                    sql = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Count(Словарь_Лесничеств.КодЛесничества) AS [Count-КодЛесничества] " &
                          "FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " &
                          "WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)=?)) " &
                          "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ;"

                    cmd12 = New OleDbCommand(sql, conn)
                    cmd12.Parameters.AddWithValue("?", cmbox_СубъектРФ.SelectedValue.ToString)
                    dataread = cmd12.ExecuteReader
                    ' Grouped by region name, so one row is expected for the chosen region.
                    While dataread.Read
                        If Not isDirty Then

                            WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                        End If
                        ' A heading is written only when the name differs from the last one
                        ' written, so consecutive messages for the same name share one heading.
                        If forest <> dataread(0).ToString Then
                            forest = dataread(0).ToString
                            WriterTXT(fileErrors, "", True)
                            WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                        End If
                        WriterTXT(fileErrors, String.Format(msgText, dataread(1) - sqlCount, dataread(1).ToString), True)
                        isDirty = True
                    End While
                    dataread.Close()
                End If
            End If

            msgText1 = " В графе '{0}' строка {1} ({2} тыс. га) должна быть БОЛЬШЕ или РАВНА строки {3} ({4} тыс. га)."
            ' Region-level pairwise checks: every allowed column and row-pair combination gets its
            ' own query.
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                For Each cdkvp As KeyValuePair(Of String, String) In DictCodeStrok
                    ' All pairs except 200 and 300 are checked for every column. Pair 200/201 is
                    ' checked only for ЛЗВПрогалины, ЛЗВЛесовосстановлениеИтого and НЗИтого, and
                    ' 300/301 only for the last two. So НЗБолота gets 12 queries and НЗИтого all
                    ' 14, for 113 queries per level.
                    If (Not (cdkvp.Key = "200" Or cdkvp.Key = "300")) _
                           Or (cdkvp.Key = "200" And (kvp.Key = "ЛЗВПрогалины" Or kvp.Key = "ЛЗВЛесовосстановлениеИтого" Or kvp.Key = "НЗИтого")) _
                           Or (cdkvp.Key = "300" And (kvp.Key = "ЛЗВЛесовосстановлениеИтого" Or kvp.Key = "НЗИтого")) Then
                        ' The codes and column name are placed directly into the SQL text. Both
                        ' come from the fixed dictionaries above.
                        sql = String.Format(sqlSubject, cdkvp.Key, cdkvp.Value, kvp.Key)

                        cmd12 = New OleDbCommand(sql, conn)
                        dataread = cmd12.ExecuteReader
                        While dataread.Read
                            If Not isDirty Then

                                WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            End If
                            If forest <> dataread(0).ToString Then
                                forest = dataread(0).ToString
                                WriterTXT(fileErrors, "", True)
                                WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                            End If
                            ' res1 is the parent total and res2 the sub-row total; the caption
                            ' gets "тыс. га" as its unit.
                            WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "тыс. га"), cdkvp.Key, dataread(1).ToString, cdkvp.Value, dataread(2).ToString, "тыс. га"), True)
                            isDirty = True
                        End While
                        dataread.Close()
                    End If
                Next
            Next

            ' Region-level rule with no tolerance: the HAVING clause reports only when row 110 is
            ' strictly below the sum. For example, 110 = 10 with 4+3+2 = 9 passes; with 4+3+4 = 11
            ' the difference is -1 and the region is reported.
            sqlSubject = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Sum(IIf([КодСтроки]='110',[{0}],0)) AS res1, Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0))  AS res2 " &
                    "FROM (Данные_12ГЛР_суб INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ) INNER JOIN Словарь_СубъектовРФ ON Данные_12ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                    "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                    "HAVING (((Sum(IIf([КодСтроки]='110',[{0}],0))-Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0)))<0));"
            ' {1} is res1, {2} is res2 and {3} is the unit string passed last.
            msgText1 = " В графе '{0}' строка 110 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                sql = String.Format(sqlSubject, kvp.Key)

                cmd12 = New OleDbCommand(sql, conn)
                dataread = cmd12.ExecuteReader
                While dataread.Read
                    If Not isDirty Then

                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If forest <> dataread(0).ToString Then
                        forest = dataread(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "тыс.га"), dataread(1).ToString, dataread(2).ToString, "тыс.га"), True)
                    isDirty = True
                End While
                dataread.Close()
            Next

            ' The same rule as the 110 check, applied to row 111 against the sum of 113, 115 and
            ' 117.
            sqlSubject = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Sum(IIf([КодСтроки]='111',[{0}],0)) AS res1, Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0))  AS res2 " &
                    "FROM (Данные_12ГЛР_суб INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР_суб.КодСЛ = Сп_СпособЛВ_12.КодСЛ) INNER JOIN Словарь_СубъектовРФ ON Данные_12ГЛР_суб.КодСубъектаРФ = Словарь_СубъектовРФ.КодСубъектаРФ " &
                    "GROUP BY Словарь_СубъектовРФ.НаименованиеСубъектаРФ " &
                    "HAVING (((Sum(IIf([КодСтроки]='111',[{0}],0))-Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0)))<0));"
            msgText1 = " В графе '{0}' строка 111 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 113+115+117 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                sql = String.Format(sqlSubject, kvp.Key)

                cmd12 = New OleDbCommand(sql, conn)
                dataread = cmd12.ExecuteReader
                While dataread.Read
                    If Not isDirty Then

                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If forest <> dataread(0).ToString Then
                        forest = dataread(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "тыс.га"), dataread(1).ToString, dataread(2).ToString, "тыс.га"), True)
                    isDirty = True
                End While
                dataread.Close()
            Next

            ' The unit-level checks use "га" as the unit in both the caption and the message,
            ' where the region level used "тыс. га".
            msgText1 = " В графе '{0}' строка {1} ({2} га) должна быть БОЛЬШЕ или РАВНА строки {3} ({4} га)."
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                For Each cdkvp As KeyValuePair(Of String, String) In DictCodeStrok
                    If (Not (cdkvp.Key = "200" Or cdkvp.Key = "300")) _
                    Or (cdkvp.Key = "200" And (kvp.Key = "ЛЗВПрогалины" Or kvp.Key = "ЛЗВЛесовосстановлениеИтого" Or kvp.Key = "НЗИтого")) _
                    Or (cdkvp.Key = "300" And (kvp.Key = "ЛЗВЛесовосстановлениеИтого" Or kvp.Key = "НЗИтого")) Then
                        ' The {2} in sqlForest is the column name, matching the region-level call
                        ' order.
                        sql = String.Format(sqlForest, cdkvp.Key, cdkvp.Value, kvp.Key)

                        cmd12 = New OleDbCommand(sql, conn)
                        dataread = cmd12.ExecuteReader
                        While dataread.Read
                            If Not isDirty Then

                                WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                            End If
                            ' forest still holds the last region name here, so the first unit
                            ' whose name differs gets its own heading.
                            If forest <> dataread(0).ToString Then
                                forest = dataread(0).ToString
                                WriterTXT(fileErrors, "", True)
                                WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                            End If
                            WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "га"), cdkvp.Key, dataread(1).ToString, cdkvp.Value, dataread(2).ToString, "га"), True)
                            isDirty = True
                        End While
                        dataread.Close()
                    End If
                Next
            Next

            ' Unit-level version of the 110 rule. Grouping by region code and unit name keeps
            ' same-named units in different regions apart.
            sqlForest = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Sum(IIf([КодСтроки]='110',[{0}],0)) AS res1, Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0))  AS res2 " & _
                    "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " & _
                    "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & _
                    "HAVING (((Sum(IIf([КодСтроки]='110',[{0}],0))-Sum(IIf([КодСтроки]='112' Or [КодСтроки]='114' Or [КодСтроки]='116',[{0}],0)))<0));"
            msgText1 = " В графе '{0}' строка 110 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 112+114+116 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                sql = String.Format(sqlForest, kvp.Key)

                cmd12 = New OleDbCommand(sql, conn)
                dataread = cmd12.ExecuteReader
                While dataread.Read
                    If Not isDirty Then

                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If forest <> dataread(0).ToString Then
                        forest = dataread(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "га"), dataread(1).ToString, dataread(2).ToString, "га"), True)
                    isDirty = True
                End While
                dataread.Close()

            Next

            ' Unit-level version of the 111 rule, with the same grouping as the 110 check above
            ' it.
            sqlForest = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Sum(IIf([КодСтроки]='111',[{0}],0)) AS res1, Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0))  AS res2 " & _
                    "FROM (Данные_12ГЛР INNER JOIN Словарь_Лесничеств ON (Данные_12ГЛР.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_12ГЛР.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сп_СпособЛВ_12 ON Данные_12ГЛР.КодСЛ = Сп_СпособЛВ_12.КодСЛ " &
                    "GROUP BY Словарь_Лесничеств.КодСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " &
                    "HAVING (((Sum(IIf([КодСтроки]='111',[{0}],0))-Sum(IIf([КодСтроки]='113' Or [КодСтроки]='115' Or [КодСтроки]='117',[{0}],0)))<0));"
            msgText1 = " В графе '{0}' строка 111 ({1} {3}) должна быть БОЛЬШЕ или РАВНА сумме строк 113+115+117 ({2} {3})."
            For Each kvp As KeyValuePair(Of String, String) In DictElements
                sql = String.Format(sqlForest, kvp.Key)

                cmd12 = New OleDbCommand(sql, conn)
                dataread = cmd12.ExecuteReader
                While dataread.Read
                    If Not isDirty Then

                        WriterTXT(fileErrors, Now.ToString("yyyy.MM.dd HH:mm:ss"), True)
                    End If
                    If forest <> dataread(0).ToString Then
                        forest = dataread(0).ToString
                        WriterTXT(fileErrors, "", True)
                        WriterTXT(fileErrors, dataread(0).ToString.ToUpper, True)
                    End If
                    WriterTXT(fileErrors, String.Format(msgText1, String.Format(kvp.Value, "га"), dataread(1).ToString, dataread(2).ToString, "га"), True)
                    isDirty = True
                End While
                dataread.Close()
            Next

            ' Closes explicitly; the Using block would dispose the connection anyway.
            conn.Close()
        End Using


    End Sub

End Class
