' Stand-in for the Oracle client and server: the members of System.Data.OracleClient
' that ZaltaDor calls, handing each statement on to PostgreSQL through Npgsql after
' rewriting the Oracle forms its SQL uses (seq.NEXTVAL, dual, '' as NULL, (+) joins).
Namespace System.Data.OracleClient

    Public Class OracleConnection
        Friend ReadOnly Connessione As NpgsqlConnection

        Public Sub New(ByVal connectionString As String)
            ' The string is handed to Npgsql unchanged, so it must use Npgsql's keywords, not
            ' Oracle's.
            Connessione = New NpgsqlConnection(connectionString)
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Connessione.State
            End Get
        End Property

        Public Sub Open()
            Connessione.Open()
        End Sub

        Public Sub Close()
            Connessione.Close()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            Return New OracleTransaction(Connessione.BeginTransaction())
        End Function
    End Class

    ' Npgsql runs every command of the connection inside its open transaction.
    Public Class OracleTransaction
        Private ReadOnly Transazione As NpgsqlTransaction

        Friend Sub New(ByVal transaction As NpgsqlTransaction)
            Transazione = transaction
        End Sub

        Public Sub Commit()
            Transazione.Commit()
        End Sub

        Public Sub Rollback()
            Transazione.Rollback()
        End Sub
    End Class

    Public Class OracleParameterCollection
        Friend ReadOnly Valori As New Dictionary(Of String, Object)

        ' Oracle stores an empty string as NULL.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            ' Unlike the library's AddWithValue, which returns the new OracleParameter, this one
            ' returns nothing.
            Valori(parameterName.TrimStart(":"c)) = If(value Is Nothing OrElse "".Equals(value), DBNull.Value, value)
        End Sub
    End Class

    Public Class OracleCommand
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OracleConnection
        Public Property Transaction As OracleTransaction
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OracleParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Return Prepara().ExecuteNonQuery()
        End Function

        Friend Function Prepara() As NpgsqlCommand
            Dim Comando As New NpgsqlCommand(Sql(CommandText), Connection.Connessione)
            Comando.CommandType = CommandType
            For Each Valore In Parameters.Valori
                Comando.Parameters.AddWithValue(Valore.Key, Valore.Value)
            Next
            Return Comando
        End Function

        ' Rewrites the Oracle forms for PostgreSQL; string literals are set aside meanwhile.
        Friend Shared Function Sql(ByVal testo As String) As String
            Dim Letterali As New List(Of String)
            ' The real client sends the text to Oracle unchanged. Here each literal other than ''
            ' is set aside as its index between ChrW(1) marks, so the second literal becomes
            ' ChrW(1) 1 ChrW(1). The rewrites below can't touch it, and the last line puts it
            ' back.
            testo = Regex.Replace(testo, "'(?:[^']|'')*'", Function(m) If(m.Value = "''", "NULL", Conserva(Letterali, m.Value)))
            ' For example, s_id.NEXTVAL becomes nextval('s_id'), PostgreSQL's form, where the real
            ' client leaves it to Oracle.
            testo = Regex.Replace(testo, "\b(\w+)\.nextval\b", "nextval('$1')", RegexOptions.IgnoreCase)
            testo = Regex.Replace(testo, "\s+from\s+dual\b", "", RegexOptions.IgnoreCase)
            If testo.Contains("(+)") Then testo = JoinEsterni(testo)
            Return Regex.Replace(testo, ChrW(1) & "(\d+)" & ChrW(1), Function(m) Letterali(CInt(m.Groups(1).Value)))
        End Function

        Private Shared Function Conserva(ByVal letterali As List(Of String), ByVal valore As String) As String
            letterali.Add(valore)
            Return ChrW(1) & (letterali.Count - 1) & ChrW(1)
        End Function

        ' The FROM item whose column carries (+) is left-joined on its conditions;
        ' the other items stay inner joins, their conditions in WHERE.
        Private Shared Function JoinEsterni(ByVal testo As String) As String
            Dim Piano As String = Maschera(testo)
            Dim DaFrom As Match = Regex.Match(Piano, "\sfrom\s", RegexOptions.IgnoreCase)
            Dim DaWhere As Match = Regex.Match(Piano, "\swhere\s", RegexOptions.IgnoreCase)
            Dim Elementi = Taglia(testo.Substring(DaFrom.Index + DaFrom.Length, DaWhere.Index - DaFrom.Index - DaFrom.Length), ",")
            Dim Condizioni = Taglia(testo.Substring(DaWhere.Index + DaWhere.Length), "\sand\s")
            Dim Join As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim Where As New List(Of String)
            For Each Condizione In Condizioni
                Dim Esterno As Match = Regex.Match(Condizione, "(\w+)\.\w+\s*\(\+\)")
                If Esterno.Success Then
                    If Not Join.ContainsKey(Esterno.Groups(1).Value) Then Join(Esterno.Groups(1).Value) = New List(Of String)
                    Join(Esterno.Groups(1).Value).Add(Condizione.Replace("(+)", ""))
                Else
                    Where.Add(Condizione)
                End If
            Next
            Dim Interni As New List(Of String)
            Dim Esterni As String = ""
            For Each Elemento In Elementi
                Dim Nome As String = Regex.Match(Elemento, "(\w+)$").Value
                If Join.ContainsKey(Nome) Then
                    Esterni &= " left join " & Elemento & " on " & String.Join(" and ", Join(Nome))
                Else
                    Interni.Add(Elemento)
                End If
            Next
            Return testo.Substring(0, DaFrom.Index) & " from " & String.Join(" cross join ", Interni) & Esterni &
                If(Where.Count > 0, " where " & String.Join(" and ", Where), "")
        End Function

        ' The text with whatever stands inside parentheses blanked out.
        Private Shared Function Maschera(ByVal testo As String) As String
            Dim Piano As New Text.StringBuilder(testo)
            Dim Livello As Integer = 0
            For i As Integer = 0 To testo.Length - 1
                If testo(i) = ")"c Then Livello -= 1
                If Livello > 0 Then Piano(i) = " "c
                If testo(i) = "("c Then Livello += 1
            Next
            Return Piano.ToString()
        End Function

        ' Splits the text at the separators that stand outside parentheses.
        Private Shared Function Taglia(ByVal testo As String, ByVal separatore As String) As List(Of String)
            Dim Parti As New List(Of String)
            Dim Inizio As Integer = 0
            For Each Separa As Match In Regex.Matches(Maschera(testo), separatore, RegexOptions.IgnoreCase)
                Parti.Add(testo.Substring(Inizio, Separa.Index - Inizio).Trim())
                Inizio = Separa.Index + Separa.Length
            Next
            Parti.Add(testo.Substring(Inizio).Trim())
            Return Parti
        End Function
    End Class

    Public Class OracleDataAdapter
        Private ReadOnly Comando As OracleCommand

        Public Sub New(ByVal selectCommand As OracleCommand)
            Comando = selectCommand
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return New NpgsqlDataAdapter(Comando.Prepara()).Fill(dataSet)
        End Function
    End Class

End Namespace
