' Stand-in for SQL Server, no part of the product: one SQLite connection for one client connection
' of TdsSunucu. The T-SQL it gets runs as it is, with only what SQLite needs: SELECT TOP n becomes
' LIMIT n, ISNULL( becomes IFNULL(, and EXEC NAME @A=..., @B=... runs the body that
' the PROSEDUR table keeps for NAME with those arguments bound as parameters.
Public Class SonucKumesi
    ''' <summary>Nothing for a statement that returns no rows; Etkilenen then holds its row count.</summary>
    Public Kolonlar As List(Of String)
    Public Satirlar As New List(Of Object())()
    Public Etkilenen As Integer
End Class

Public Class SqliteOturum
    Implements IDisposable

    Private ReadOnly baglanti As SqliteConnection

    Public Sub New(dosya As String)
        baglanti = New SqliteConnection("Data Source=" & dosya & ";Pooling=False")
        baglanti.Open()
    End Sub

    ''' <summary>
    ''' Runs one request with its parameters (names with @; Nothing for none). Parameters stay bound
    ''' parameters; a failing statement throws SqliteException and leaves an open transaction open.
    ''' </summary>
    Public Function Calistir(sql As String, parametreler As Dictionary(Of String, Object)) As List(Of SonucKumesi)
        Dim degerler = If(parametreler, New Dictionary(Of String, Object)())
        Dim exec = Regex.Match(sql, "^\s*EXEC(UTE)?\s+(\w+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If exec.Success Then
            Dim arguman As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each m As Match In Regex.Matches(exec.Groups(3).Value, "(@\w+)\s*=\s*('(?:[^']|'')*'|[^,\s]+)")
                arguman(m.Groups(1).Value) = Deger(m.Groups(2).Value, degerler)
            Next
            sql = ProsedurGovdesi(exec.Groups(2).Value)
            degerler = arguman
        Else
            Dim top = Regex.Match(sql, "^(\s*SELECT\s+)TOP\s+(\d+)\s+(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then sql = top.Groups(1).Value & top.Groups(3).Value & " LIMIT " & top.Groups(2).Value
            ' ISNULL is an operator in SQLite; its function form is IFNULL.
            sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        End If

        Dim kumeler As New List(Of SonucKumesi)()
        Using cmd = baglanti.CreateCommand()
            cmd.CommandText = sql
            For Each d In degerler
                cmd.Parameters.AddWithValue(d.Key, d.Value)
            Next
            Using dr = cmd.ExecuteReader()
                Do
                    If dr.FieldCount > 0 Then
                        Dim kume As New SonucKumesi With {.Kolonlar = New List(Of String)()}
                        For i = 0 To dr.FieldCount - 1
                            kume.Kolonlar.Add(dr.GetName(i))
                        Next
                        While dr.Read()
                            Dim satir(dr.FieldCount - 1) As Object
                            dr.GetValues(satir)
                            kume.Satirlar.Add(satir)
                        End While
                        kumeler.Add(kume)
                    End If
                Loop While dr.NextResult()
                kumeler.Add(New SonucKumesi With {.Etkilenen = Math.Max(dr.RecordsAffected, 0)})
            End Using
        End Using
        Return kumeler
    End Function

    Private Function ProsedurGovdesi(ad As String) As String
        Using cmd = baglanti.CreateCommand()
            cmd.CommandText = "SELECT GOVDE FROM PROSEDUR WHERE AD = @AD COLLATE NOCASE"
            cmd.Parameters.AddWithValue("@AD", ad)
            Dim govde = cmd.ExecuteScalar()
            If govde Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & ad & "'.")
            Return CStr(govde)
        End Using
    End Function

    ''' <summary>An argument of EXEC: a parameter of the request, a quoted string, NULL or a number.</summary>
    Private Shared Function Deger(metin As String, parametreler As Dictionary(Of String, Object)) As Object
        If metin.StartsWith("@") Then Return parametreler(metin)
        If metin.StartsWith("'") Then Return metin.Substring(1, metin.Length - 2).Replace("''", "'")
        If metin.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        Dim tamsayi As Long
        If Long.TryParse(metin, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, tamsayi) Then Return tamsayi
        Return Double.Parse(metin, CultureInfo.InvariantCulture)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        baglanti.Dispose()
    End Sub
End Class
