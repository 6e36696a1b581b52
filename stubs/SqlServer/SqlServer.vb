' Stand-in for SQL Server, for the tests and the example only: it is not SQL Server. It listens on
' 127.0.0.1, speaks the part of TDS 7.4 that SqlClient sends (no encryption) and runs the statements
' on one SQLite database (Microsoft.Data.Sqlite), a connection of its own for each client.
' Usage: SqlServer PORT script.sql ...   (the scripts run at start, in order)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module SqlServer

    ReadOnly Cadena As String = "Data Source=" & Path.GetTempFileName()
    ReadOnly Unicode As Encoding = Encoding.Unicode
    Const Tamano As Integer = 4096
    ReadOnly Intercalacion As Byte() = {9, 4, &HD0, 0, &H34}
    Dim Transacciones As Long

    Sub Main(args As String())
        Using cn = Conectar()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteNonQuery()
                For Each archivo In args.Skip(1)
                    cmd.CommandText = Traducir(File.ReadAllText(archivo))
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Using
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Call New Threading.Thread(Sub() Atender(cliente)).Start()
        Loop
    End Sub

    ' T-SQL that SQLite does not parse as it is.
    Function Traducir(sql As String) As String
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\((\d+)\)\s*,", "CONVERT_VARCHAR($1,", RegexOptions.IgnoreCase)
    End Function

    Function Conectar() As SqliteConnection
        Dim cn As New SqliteConnection(Cadena)
        cn.Open()
        cn.CreateFunction("GETDATE", Function() Date.Now)
        ' STR(x, length, decimals): rounded and right-aligned.
        cn.CreateFunction("STR", Function(x As Double?, largo As Integer, decimales As Integer) If(x Is Nothing, Nothing,
            Math.Round(x.Value, decimales, MidpointRounding.AwayFromZero).ToString("F" & decimales, CultureInfo.InvariantCulture).PadLeft(largo)))
        ' CONVERT(VARCHAR(n), date, 103): dd/mm/yyyy; a text date is read as SQL Server's default mdy.
        cn.CreateFunction("CONVERT_VARCHAR", Function(largo As Integer, fecha As String, estilo As Integer)
                                                 ' estilo is ignored here, so every style gives
                                                 ' dd/MM/yyyy. In SQL Server the style number picks
                                                 ' the format, and 103 is only one of them.
                                                 Return Left(Date.Parse(fecha, CultureInfo.InvariantCulture).ToString("dd/MM/yyyy"), largo)
                                             End Function)
        Return cn
    End Function

    Sub Atender(cliente As TcpClient)
        Dim red = cliente.GetStream()
        Dim cn = Conectar()
        Dim tr As SqliteTransaction = Nothing
        Dim id As Byte() = Nothing
        Try
            Do
                Dim tipo As Byte
                Dim m = Recibir(red, tipo)
                Dim salida As New MemoryStream
                Dim w As New BinaryWriter(salida)
                Dim p = If(tipo = 1 OrElse tipo = 3 OrElse tipo = &HE, BitConverter.ToInt32(m, 0), 0)
                Select Case tipo
                    Case &H12 ' PRELOGIN: version 12.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        Token(w, &HAD, CByte(1), New Byte() {&H74, 0, 0, 4}, "SqlServer stand-in", New Byte() {12, 0, 0, 0})
                        Token(w, &HE3, CByte(1), "Precios", "master")
                        Token(w, &HE3, CByte(4), Tamano.ToString(), Tamano.ToString())
                        Token(w, &HE3, CByte(7), CByte(5), Intercalacion, CByte(0))
                        Fin(w, &HFD, 0, 0)
                    Case 1 ' SQL batch
                        Ejecutar(w, cn, tr, Unicode.GetString(m, p, m.Length - p), New List(Of SqliteParameter), &HFD)
                    Case 3 ' RPC: sp_executesql
                        p += If(BitConverter.ToUInt16(m, p) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(m, p)) + 2
                        Dim valores As New List(Of SqliteParameter)
                        While p < m.Length
                            Dim nombre = Unicode.GetString(m, p + 1, 2 * m(p))
                            p += 1 + 2 * m(p)
                            valores.Add(New SqliteParameter(nombre, Leer(m, p)))
                        End While
                        Ejecutar(w, cn, tr, valores(0).Value, valores.Skip(2).ToList(), &HFF)
                        Fin(w, &HFE, 0, 0)
                    Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback (of the whole transaction)
                        Select Case BitConverter.ToUInt16(m, p)
                            Case 5
                                tr = cn.BeginTransaction()
                                id = BitConverter.GetBytes(Threading.Interlocked.Increment(Transacciones))
                                Token(w, &HE3, CByte(8), CByte(8), id, CByte(0))
                            Case 7, 8
                                If m(p) = 7 Then tr.Commit() Else tr.Rollback()
                                tr = Nothing
                                Token(w, &HE3, CByte(m(p) + 2), CByte(0), CByte(8), id)
                        End Select
                        Fin(w, &HFD, 0, 0)
                End Select
                Enviar(red, salida.ToArray())
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is EndOfStreamException Then Console.Error.WriteLine(ex.Message)
        Finally
            cn.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' One message, put together from its packets.
    Function Recibir(red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            red.ReadExactly(cabecera)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(datos)
            mensaje.Write(datos)
            tipo = cabecera(0)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Sub Enviar(red As Stream, mensaje As Byte())
        Dim paquete = 1
        For inicio = 0 To Math.Max(mensaje.Length - 1, 0) Step Tamano - 8
            Dim largo = Math.Min(Tamano - 8, mensaje.Length - inicio)
            Dim ultimo = If(inicio + largo >= mensaje.Length, 1, 0)
            red.Write(New Byte() {4, ultimo, (largo + 8) >> 8, (largo + 8) And 255, 0, 0, paquete And 255, 0})
            red.Write(mensaje, inicio, largo)
            paquete += 1
        Next
    End Sub

    ' The value of one RPC parameter: status, TYPE_INFO and value.
    Function Leer(m As Byte(), ByRef p As Integer) As Object
        Dim tipo = m(p + 1)
        If tipo = &HE7 Then ' NVARCHAR: maximum length, collation, length
            Dim largo = BitConverter.ToUInt16(m, p + 9)
            p += 11
            If largo = &HFFFF Then Return DBNull.Value
            p += largo
            Return Unicode.GetString(m, p - largo, largo)
        End If
        Dim n = m(p + 3) ' INTN, BITN, FLTN, DATETIMN: maximum length, length
        p += 4 + n
        Dim i = p - n
        If n = 0 Then Return DBNull.Value
        Select Case tipo * 10 + n
            Case &H26 * 10 + 1, &H68 * 10 + 1 : Return m(i)
            Case &H26 * 10 + 2 : Return BitConverter.ToInt16(m, i)
            Case &H26 * 10 + 4 : Return BitConverter.ToInt32(m, i)
            Case &H26 * 10 + 8 : Return BitConverter.ToInt64(m, i)
            Case &H6D * 10 + 4 : Return BitConverter.ToSingle(m, i)
            Case &H6D * 10 + 8 : Return BitConverter.ToDouble(m, i)
            Case &H6F * 10 + 8 : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, i)).AddMilliseconds(BitConverter.ToUInt32(m, i + 4) * 10 / 3)
        End Select
        ' Parameters of any other TDS type throw here, for example decimal, datetime2 or
        ' varbinary. The exception ends the client's connection in Atender. SQL Server accepts
        ' those types.
        Throw New NotSupportedException("TDS type " & tipo)
    End Function

    ' Runs one statement and writes its rows (COLMETADATA, ROW) and its DONE, or an ERROR.
    Sub Ejecutar(w As BinaryWriter, cn As SqliteConnection, tr As SqliteTransaction, sql As String, parametros As List(Of SqliteParameter), hecho As Byte)
        Dim filas As New List(Of Object())
        Dim cuenta As Integer
        Dim tipos As Integer() = Nothing
        Try
            Using cmd = cn.CreateCommand()
                cmd.CommandText = Traducir(sql)
                cmd.Transaction = tr
                cmd.Parameters.AddRange(parametros)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim fila(r.FieldCount - 1) As Object
                        r.GetValues(fila)
                        filas.Add(fila)
                    End While
                    cuenta = If(r.FieldCount > 0, filas.Count, r.RecordsAffected)
                    If r.FieldCount > 0 Then
                        ' The column's type: 0 bigint, 1 float, 2 nvarchar, from the values it holds.
                        ReDim tipos(r.FieldCount - 1)
                        w.Write(CByte(&H81))
                        w.Write(CUShort(r.FieldCount))
                        For c = 0 To r.FieldCount - 1
                            Dim t = -1
                            For Each fila In filas
                                If TypeOf fila(c) Is Long Then t = Math.Max(t, 0)
                                If TypeOf fila(c) Is Double Then t = Math.Max(t, 1)
                                If TypeOf fila(c) Is String Then t = 2
                            Next
                            ' Column types are guessed from the returned values, not from the
                            ' schema. Integers come back as bigint, real numbers as float and
                            ' everything else as nvarchar, and a column of only nulls is sent as
                            ' nvarchar. SQL Server reports the declared type, so a reader here may
                            ' see Int64 or Double where SQL Server would give Int32 or Decimal.
                            tipos(c) = If(t < 0, 2, t)
                            w.Write(0)
                            w.Write(CUShort(1))
                            w.Write(New Byte() {&H26, &H6D, &HE7}(tipos(c)))
                            If tipos(c) = 2 Then w.Write(CUShort(8000)) : w.Write(Intercalacion) Else w.Write(CByte(8))
                            Texto(w, r.GetName(c))
                        Next
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Every failure is reported as error 50000, state 1, class 16, carrying SQLite's
            ' message. SQL Server sends the number and severity of the actual error.
            Token(w, &HAA, 50000, CByte(1), CByte(16), CUShort(ex.Message.Length), Unicode.GetBytes(ex.Message), "SqlServer", "", 1)
            Fin(w, hecho, 2, 0)
            Return
        End Try
        For Each fila In filas
            w.Write(CByte(&HD1))
            For c = 0 To fila.Length - 1
                If tipos(c) = 2 Then
                    If IsDBNull(fila(c)) Then w.Write(CUShort(&HFFFF)) Else w.Write(CUShort(2 * fila(c).ToString().Length)) : w.Write(Unicode.GetBytes(fila(c).ToString()))
                ElseIf IsDBNull(fila(c)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If tipos(c) = 0 Then w.Write(CLng(fila(c))) Else w.Write(CDbl(fila(c)))
                End If
            Next
        Next
        Fin(w, hecho, If(hecho = &HFF, 1, 0), cuenta)
    End Sub

    ' DONE, DONEPROC or DONEINPROC with its row count.
    Sub Fin(w As BinaryWriter, hecho As Byte, estado As Integer, cuenta As Long)
        w.Write(hecho)
        w.Write(CUShort(estado Or If(hecho = &HFE, 0, &H10)))
        w.Write(CUShort(0))
        w.Write(cuenta)
    End Sub

    ' A token with a two-byte length; strings go as B_VARCHAR.
    Sub Token(w As BinaryWriter, tipo As Byte, ParamArray partes As Object())
        Dim cuerpo As New MemoryStream
        Dim b As New BinaryWriter(cuerpo)
        For Each parte In partes
            If TypeOf parte Is String Then Texto(b, parte) Else b.Write(parte)
        Next
        w.Write(tipo)
        w.Write(CUShort(cuerpo.Length))
        w.Write(cuerpo.ToArray())
    End Sub

    Sub Texto(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Unicode.GetBytes(s))
    End Sub

End Module
