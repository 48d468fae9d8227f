Public Module modGlobal

    ' The Access database and the log of the checks both lie in the program's folder.
    Public strConnBD As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}"
    Public strBD As String = IO.Path.Combine(Application.StartupPath, "ГЛР.mdb")
    Public fileErrors As String = IO.Path.Combine(Application.StartupPath, "Errors.txt")

    ' The dictionaries read from the database when the main window loads.
    Public ds As New DataSet
    ' Set by n_Контроль_13 when a finding other than the count of loaded units was written.
    Public isKolLes As Boolean

    ''' <summary>
    ''' Writes text to file as one line; append = False starts the file anew.
    ''' </summary>
    Public Sub WriterTXT(file As String, text As String, append As Boolean)
        Using writer As New IO.StreamWriter(file, append)
            writer.WriteLine(text)
        End Using
    End Sub

End Module
