<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Writes the settings file where New clsSQL() reads it, as the clinic program does, and creates the class.</summary>
Module Settings
    Public Function NewSQL(ByVal piType As Integer, Optional ByVal psLanguage As String = "tc", Optional ByVal psLocation As String = "1") As clsSQL
        Dim sPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.TCMA\Config"
        Dim dt As New DataTable("setting")
        dt.Columns.Add("name")
        dt.Columns.Add("value")
        dt.Rows.Add("Type", piType)
        dt.Rows.Add("Location", psLocation)
        dt.Rows.Add("Language", psLanguage)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sPath)))
        dt.WriteXml(sPath)
        Return New clsSQL()
    End Function
End Module
