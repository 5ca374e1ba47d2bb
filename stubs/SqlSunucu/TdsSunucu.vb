' Stand-in for SQL Server, no part of the product: a small TDS 7.4 server on 127.0.0.1 that
' System.Data.SqlClient connects to with an ordinary connection string. It answers PRELOGIN with no
' encryption, accepts any LOGIN7, and hands SQL batches, sp_executesql RPCs and transaction
' requests to one SqliteOturum per client connection.
Public Class TdsSunucu
    Private ReadOnly dosya As String
    Private ReadOnly istemciler As New List(Of TcpClient)()
    Private dinleyici As TcpListener

    ''' <summary>Creates the database (Veritabani.sql) when the file is new.</summary>
    Public Sub New(veritabaniDosyasi As String)
        dosya = Path.GetFullPath(veritabaniDosyasi)
        If File.Exists(dosya) AndAlso New FileInfo(dosya).Length > 0 Then Return
        Using akis = GetType(TdsSunucu).Assembly.GetManifestResourceStream("Veritabani.sql"),
              okuyucu As New StreamReader(akis),
              oturum As New SqliteOturum(dosya)
            oturum.Calistir(okuyucu.ReadToEnd(), New Dictionary(Of String, Object)())
        End Using
    End Sub

    ''' <summary>Listens on 127.0.0.1:port (0 takes a free port) and returns the port.</summary>
    Public Function Baslat(port As Integer) As Integer
        dinleyici = New TcpListener(IPAddress.Loopback, port)
        dinleyici.Start()
        Dim t As New Thread(AddressOf Dinle) With {.IsBackground = True}
        t.Start()
        Return CType(dinleyici.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub Durdur()
        dinleyici.Stop()
        SyncLock istemciler
            For Each istemci In istemciler
                istemci.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Dinle()
        Try
            Do
                Dim istemci = dinleyici.AcceptTcpClient()
                SyncLock istemciler
                    istemciler.Add(istemci)
                End SyncLock
                Dim t As New Thread(Sub() Hizmet(istemci)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException ' stopped before the thread came to accept
        End Try
    End Sub

    Private Sub Hizmet(istemci As TcpClient)
        Dim tranNo As Long = 0
        Try
            Using oturum As New SqliteOturum(dosya), akis = istemci.GetStream()
                Do
                    Dim tur As Byte
                    Dim istek = MesajOku(akis, tur)
                    If istek Is Nothing Then Exit Do
                    Dim cevap As New MemoryStream()
                    Dim w As New BinaryWriter(cevap)
                    Select Case tur
                        Case &H12 ' PRELOGIN: VERSION and ENCRYPTION = 2 (not supported)
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is accepted
                            EnvChange(w, 7, New Byte() {&H1F, 4, &HD0, 0, 0}, New Byte() {})
                            Dim ad = Encoding.Unicode.GetBytes("SqlSunucu")
                            w.Write(CByte(&HAD))
                            w.Write(CUShort(10 + ad.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(ad.Length \ 2)})
                            w.Write(ad)
                            w.Write(New Byte() {1, 0, 0, 0})
                            Done(w, 0, 0)
                        Case &H1 ' SQL batch
                            Dim bas = BitConverter.ToInt32(istek, 0)
                            Yanitla(w, oturum, Encoding.Unicode.GetString(istek, bas, istek.Length - bas), New Dictionary(Of String, Object)())
                        Case &H3 ' RPC: sp_executesql with the statement, its declarations and the values
                            Dim r As New BinaryReader(New MemoryStream(istek))
                            r.BaseStream.Position = BitConverter.ToInt32(istek, 0)
                            Dim adUzunluk = r.ReadUInt16()
                            ' The procedure name is read past and never checked, so every RPC runs
                            ' as if it were sp_executesql; SQL Server calls whichever procedure
                            ' the request names.
                            r.ReadBytes(If(adUzunluk = &HFFFF, 2, adUzunluk * 2))
                            r.ReadUInt16()
                            Dim degerler As New List(Of KeyValuePair(Of String, Object))()
                            Do While r.BaseStream.Position < r.BaseStream.Length
                                Dim isim = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                                r.ReadByte()
                                degerler.Add(New KeyValuePair(Of String, Object)(isim, DegerOku(r)))
                            Loop
                            Dim parametreler As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            ' The second value, the declaration string, is dropped. Parameter
                            ' types therefore come only from the TDS value types that DegerOku
                            ' reads, whereas SQL Server types the parameters from those
                            ' declarations.
                            For Each d In degerler.Skip(2)
                                parametreler(d.Key) = d.Value
                            Next
                            Yanitla(w, oturum, CStr(degerler(0).Value), parametreler)
                        Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback
                            Dim istekTuru = BitConverter.ToUInt16(istek, BitConverter.ToInt32(istek, 0))
                            Try
                                If istekTuru = 5 Then
                                    oturum.Calistir("BEGIN", Nothing)
                                    tranNo += 1
                                    EnvChange(w, 8, BitConverter.GetBytes(tranNo), New Byte() {})
                                Else
                                    Try
                                        oturum.Calistir(If(istekTuru = 7, "COMMIT", "ROLLBACK"), Nothing)
                                    Catch ex As SqliteException When istekTuru = 8
                                    End Try
                                    EnvChange(w, If(istekTuru = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(tranNo))
                                End If
                                Done(w, 0, 0)
                            Catch ex As SqliteException
                                Hata(w, ex.Message)
                            End Try
                        Case Else ' attention and anything else: acknowledged
                            Done(w, &H20, 0)
                    End Select
                    MesajYaz(akis, cevap.ToArray())
                Loop
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("SqlSunucu: " & ex.Message)
        Finally
            istemci.Close()
            SyncLock istemciler
                istemciler.Remove(istemci)
            End SyncLock
        End Try
    End Sub

    ''' <summary>Runs the SQL and writes its result sets, a DONE with the row count, or an ERROR.</summary>
    Private Shared Sub Yanitla(w As BinaryWriter, oturum As SqliteOturum, sql As String, parametreler As Dictionary(Of String, Object))
        Dim kumeler As List(Of SonucKumesi)
        Try
            kumeler = oturum.Calistir(sql, parametreler)
        Catch ex As Exception
            Hata(w, ex.Message)
            Return
        End Try
        Dim etkilenen = 0
        For Each kume In kumeler
            If kume.Kolonlar Is Nothing Then
                etkilenen += kume.Etkilenen
                Continue For
            End If
            SonucYaz(w, kume)
            Done(w, &H11, kume.Satirlar.Count)
        Next
        Done(w, &H10, etkilenen)
    End Sub

    ''' <summary>
    ''' A column is bigint when all its values are integers, float when any is real, and nvarchar
    ''' when any is text or when all are NULL.
    ''' </summary>
    Private Shared Sub SonucYaz(w As BinaryWriter, kume As SonucKumesi)
        Dim adet = kume.Kolonlar.Count
        Dim tipler(adet - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CUShort(adet))
        For i = 0 To adet - 1
            Dim tip = -1
            For Each satir In kume.Satirlar
                If TypeOf satir(i) Is Long Then
                    tip = Math.Max(tip, 0)
                ElseIf TypeOf satir(i) Is Double Then
                    tip = Math.Max(tip, 1)
                ElseIf Not TypeOf satir(i) Is DBNull Then
                    tip = 2
                End If
            Next
            ' Result columns are only ever described as bigint, float or nvarchar, chosen from the
            ' values. SQL Server reports each column's declared type instead, so a client that
            ' expects decimal, int or datetime gets a different type from this stub.
            tipler(i) = If(tip < 0, 2, tip)
            w.Write(0)
            w.Write(CUShort(9))
            Select Case tipler(i)
                Case 0 : w.Write(New Byte() {&H26, 8})
                Case 1 : w.Write(New Byte() {&H6D, 8})
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, &H1F, 4, &HD0, 0, 0})
            End Select
            Dim ad = kume.Kolonlar(i)
            BVarchar(w, If(ad.Length > 128, ad.Substring(0, 128), ad))
        Next
        For Each satir In kume.Satirlar
            w.Write(CByte(&HD1))
            For i = 0 To adet - 1
                Dim deger = satir(i)
                If TypeOf deger Is DBNull Then
                    If tipler(i) = 2 Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                ElseIf tipler(i) = 0 Then
                    w.Write(CByte(8))
                    w.Write(CLng(deger))
                ElseIf tipler(i) = 1 Then
                    w.Write(CByte(8))
                    w.Write(CDbl(deger))
                Else
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(deger, CultureInfo.InvariantCulture))
                    w.Write(CUShort(b.Length))
                    w.Write(b)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads one RPC value: Long and Integer as Long, Decimal and Double as Double, Boolean as
    ''' 0/1, DateTime as 'yyyy-MM-dd HH:mm:ss.fff' text, String as text, NULL as DBNull.
    ''' </summary>
    Private Shared Function DegerOku(r As BinaryReader) As Object
        Dim tip = r.ReadByte()
        If tip = &HE7 Then ' NVARCHAR, in PLP chunks when declared as max
            Dim azami = r.ReadUInt16()
            r.ReadBytes(5)
            If azami <> &HFFFF Then
                Dim n = r.ReadUInt16()
                Return If(n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n)))
            End If
            If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
            Dim parcalar As New MemoryStream()
            Do
                Dim n = r.ReadInt32()
                If n = 0 Then Exit Do
                parcalar.Write(r.ReadBytes(n), 0, n)
            Loop
            Return Encoding.Unicode.GetString(parcalar.ToArray())
        End If
        r.ReadByte()
        Dim olcek As Byte = 0
        If tip = &H6C OrElse tip = &H6A Then ' NUMERICN, DECIMALN: precision and scale
            r.ReadByte()
            olcek = r.ReadByte()
        End If
        Dim uzunluk = r.ReadByte()
        If uzunluk = 0 Then Return DBNull.Value
        Dim b = r.ReadBytes(uzunluk)
        Select Case tip
            Case &H26 ' INTN
                Array.Resize(b, 8)
                If uzunluk < 8 AndAlso (b(uzunluk - 1) And &H80) <> 0 Then
                    For i = uzunluk To 7
                        b(i) = &HFF
                    Next
                End If
                Return BitConverter.ToInt64(b, 0)
            Case &H68 ' BITN
                Return CLng(b(0))
            Case &H6D ' FLTN
                Return If(uzunluk = 8, BitConverter.ToDouble(b, 0), CDbl(BitConverter.ToSingle(b, 0)))
            Case &H6C, &H6A
                Dim buyukluk(15) As Byte
                Array.Copy(b, 1, buyukluk, 0, uzunluk - 1)
                Return CDbl(New Decimal(BitConverter.ToInt32(buyukluk, 0), BitConverter.ToInt32(buyukluk, 4), BitConverter.ToInt32(buyukluk, 8), b(0) = 0, olcek))
            Case &H6F ' DATETIMN: days since 1900-01-01 and 1/300 s ticks
                Dim zaman = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                Return zaman.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Select
        ' Any other parameter type, such as uniqueidentifier or varbinary, is refused here, while
        ' SQL Server accepts it.
        Throw New NotSupportedException("TDS tipi desteklenmiyor: " & tip)
    End Function

    Private Shared Sub Hata(w As BinaryWriter, mesaj As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(14 + mesaj.Length * 2))
        ' Every error goes out as number 50000, class 16 and state 1, whatever failed. SQL Server
        ' sends the real error number and severity, so client code that branches on
        ' SqlException.Number sees only 50000 here.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(mesaj.Length))
        w.Write(Encoding.Unicode.GetBytes(mesaj))
        w.Write(New Byte() {0, 0})
        w.Write(1)
        Done(w, 2, 0)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, durum As Integer, sayi As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(durum))
        w.Write(CUShort(0))
        w.Write(sayi)
    End Sub

    Private Shared Sub EnvChange(w As BinaryWriter, tur As Byte, yeni As Byte(), eski As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + yeni.Length + eski.Length))
        w.Write(New Byte() {tur, CByte(yeni.Length)})
        w.Write(yeni)
        w.Write(CByte(eski.Length))
        w.Write(eski)
    End Sub

    Private Shared Sub BVarchar(w As BinaryWriter, metin As String)
        w.Write(CByte(metin.Length))
        w.Write(Encoding.Unicode.GetBytes(metin))
    End Sub

    ''' <summary>One message: packets until the one whose status has bit 0x01. Nothing at the end of the stream.</summary>
    Private Shared Function MesajOku(akis As Stream, ByRef tur As Byte) As Byte()
        Dim govde As New MemoryStream()
        Dim baslik(7) As Byte
        Do
            If Not TamOku(akis, baslik) Then Return Nothing
            tur = baslik(0)
            Dim parca(baslik(2) * 256 + baslik(3) - 9) As Byte
            If Not TamOku(akis, parca) Then Return Nothing
            govde.Write(parca, 0, parca.Length)
            If (baslik(1) And 1) <> 0 Then Return govde.ToArray()
        Loop
    End Function

    Private Shared Function TamOku(akis As Stream, tampon As Byte()) As Boolean
        Dim okunan = 0
        Do While okunan < tampon.Length
            Dim n = akis.Read(tampon, okunan, tampon.Length - okunan)
            If n = 0 Then Return False
            okunan += n
        Loop
        Return True
    End Function

    Private Shared Sub MesajYaz(akis As Stream, veri As Byte())
        Dim konum = 0
        Dim no = 1
        Do
            Dim n = Math.Min(4088, veri.Length - konum)
            Dim paket(n + 7) As Byte
            paket(0) = 4
            paket(1) = If(konum + n >= veri.Length, 1, 0)
            paket(2) = CByte((n + 8) >> 8)
            paket(3) = CByte((n + 8) And &HFF)
            paket(6) = CByte(no And &HFF)
            Array.Copy(veri, konum, paket, 8, n)
            akis.Write(paket, 0, paket.Length)
            konum += n
            no += 1
        Loop While konum < veri.Length
    End Sub
End Class
