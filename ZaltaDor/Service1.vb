''' <summary>
''' Replaces the contents of ce_import_filtro with the rows of Cassaedile.xml. The file is read into
''' a DataSet shaped by its schema, and the table is emptied. Each row of the first DataTable is
''' then inserted with one parameter per column, named after that column, so the DataTable's column
''' names must match the table's.
''' </summary>
Public Class Service1

    'Carica Cassaedile.xml (schema CassaedileSchema.xml) in ce_import_filtro, al posto dell'importazione precedente
    Public Sub ImportaFileXml()
        ' The folder is joined to the file names as it is, so the setting must end with a path
        ' separator.
        Dim CartellaLocaleXML_CSV As String = System.Configuration.ConfigurationSettings.AppSettings("CartellaLocaleXML_CSV")
        Dim Conn As String = System.Configuration.ConfigurationSettings.AppSettings("dbConn.ConnectionString")
        Dim DatasetCassaedile As New DataSet
        DatasetCassaedile.ReadXmlSchema(CartellaLocaleXML_CSV & "CassaedileSchema.xml")
        DatasetCassaedile.ReadXml(CartellaLocaleXML_CSV & "Cassaedile.xml")

        Dim dbconnection As New OracleClient.OracleConnection(Conn)
        Dim dbcommand As New OracleClient.OracleCommand
        dbconnection.Open()
        dbcommand.CommandType = CommandType.Text
        dbcommand.Connection = dbconnection
        dbcommand.CommandText = "delete from ce_import_filtro"
        dbcommand.ExecuteNonQuery()

        For Each Riga As DataRow In DatasetCassaedile.Tables(0).Rows
            Dim Campi As New List(Of String)
            dbcommand = New OracleClient.OracleCommand
            dbcommand.CommandType = CommandType.Text
            dbcommand.Connection = dbconnection
            For Each Colonna As DataColumn In DatasetCassaedile.Tables(0).Columns
                Campi.Add(Colonna.ColumnName)
                dbcommand.Parameters.AddWithValue(":" & Colonna.ColumnName, Riga(Colonna))
            Next
            ' For columns A and B the text is Insert into ce_import_filtro (A,B) values(:A,:B),
            ' which matches the parameters added above.
            dbcommand.CommandText = "Insert into ce_import_filtro (" & String.Join(",", Campi) & ") values(:" & String.Join(",:", Campi) & ")"
            dbcommand.ExecuteNonQuery()
        Next
        dbconnection.Close()
    End Sub

End Class
