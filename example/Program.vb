Imports DLL_SQL

' Does the clinic program's part: puts the settings where New clsSQL() reads them, then asks for SQL.
Module Program
    Sub Main()
        Dim sConfig As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.TCMA\Config"
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sConfig)))
        IO.File.Copy(IO.Path.Combine(AppContext.BaseDirectory, "Config"), sConfig, True)

        Dim cSQL As New clsSQL()
        Console.WriteLine(cSQL.verifyLoginStatus("amy", "secret-key"))
        Console.WriteLine(cSQL.fetchStaffGroup())
        Console.WriteLine(cSQL.report_fetchPOInfo("PO-0042"))
    End Sub
End Module
