<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Test helpers: the settings file the clinic program writes, and the rows it hands in.
Module Settings
    ' Writes the settings where New clsSQL() reads them, as the clinic program does, and creates the class.
    Public Function NewSQL(ByVal piType As Integer, Optional ByVal psLanguage As String = "tc", Optional ByVal psLocation As String = "1", Optional ByVal psDispLocation As String = "") As clsSQL
        Dim sPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.TCMA\Config"
        Dim dt As New DataTable("setting")
        dt.Columns.Add("name")
        dt.Columns.Add("value")
        dt.Rows.Add("Type", piType)
        dt.Rows.Add("Location", psLocation)
        dt.Rows.Add("Language", psLanguage)
        If psDispLocation <> "" Then dt.Rows.Add("DispLocation", psDispLocation)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sPath)))
        dt.WriteXml(sPath)
        Return New clsSQL()
    End Function

    ' One row of a new table: column names and values alternate.
    Public Function Row(ParamArray poNameValue() As Object) As DataRow
        Dim dt As New DataTable()
        Dim oValues As New List(Of Object)
        For i As Integer = 0 To poNameValue.Length - 1 Step 2
            dt.Columns.Add(CStr(poNameValue(i)), ColumnType(poNameValue(i + 1)))
            oValues.Add(poNameValue(i + 1))
        Next
        Return dt.Rows.Add(oValues.ToArray())
    End Function

    ' A view of rows under the comma-separated column names.
    Public Function View(ByVal psColumns As String, ParamArray poRows()() As Object) As DataView
        Dim dt As New DataTable()
        Dim sColumns() As String = psColumns.Split(","c)
        For i As Integer = 0 To sColumns.Length - 1
            dt.Columns.Add(sColumns(i).Trim(), ColumnType(poRows(0)(i)))
        Next
        For Each oRow As Object() In poRows
            dt.Rows.Add(oRow)
        Next
        Return New DataView(dt)
    End Function

    ' One row whose every column holds its own name, so a test sees where each value lands.
    Public Function NamedRow(ByVal psColumns As String) As DataRow
        Dim oNames() As Object = psColumns.Split(","c).Select(Function(s) CObj(s.Trim())).ToArray()
        Return View(psColumns, oNames).Table.Rows(0)
    End Function

    Private Function ColumnType(ByVal poValue As Object) As Type
        Return If(TypeOf poValue Is DBNull, GetType(String), poValue.GetType())
    End Function
End Module
