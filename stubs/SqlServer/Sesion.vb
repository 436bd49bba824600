' Part of the SQL Server stand-in: one client connection. It reads TDS messages, answers PRELOGIN,
' LOGIN7, SQL batches, sp_executesql calls, transaction requests and attentions, and runs the
' statements on its own SQLite connection.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' A connection reset from the pool only rolls back an open transaction here, whereas SQL Server
''' also resets the rest of the session's state.
''' </summary>
Public Class Sesion

    ' SQL_Latin1_General_CP1_CI_AS, announced at login and given with every text column.
    Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Dim red As NetworkStream
    Dim sqlite As SqliteConnection
    Dim tamPaquete As Integer = 4096
    Dim transaccion As Long
    Dim enTransaccion As Boolean
    Dim salida As New MemoryStream
    Dim w As New BinaryWriter(salida, Encoding.Unicode)

    Public Sub New(ByVal cliente As TcpClient, ByVal cadena As String)
        red = cliente.GetStream()
        sqlite = New SqliteConnection(cadena)
        sqlite.Open()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim estado As Byte
                Dim tipo As Integer
                Dim datos = LeerMensaje(tipo, estado)
                If datos Is Nothing Then Exit Do
                Dim r As New BinaryReader(New MemoryStream(datos), Encoding.Unicode)
                ' A pooled connection handed out again comes with the reset flag: a transaction
                ' left open on it is rolled back.
                If (estado And &H18) <> 0 AndAlso enTransaccion Then Terminar("ROLLBACK")
                Select Case tipo
                    Case &H12 : PreLogin()
                    Case &H10 : Login(r)
                    Case &H1
                        SaltarEncabezados(r)
                        Ejecutar(Encoding.Unicode.GetString(datos, CInt(r.BaseStream.Position), datos.Length - CInt(r.BaseStream.Position)), New Dictionary(Of String, Object), False)
                    Case &H3 : Rpc(r)
                    Case &HE : PeticionTransaccion(r)
                    Case &H6 : Done(&HFD, &H20, 0)
                    Case Else : Throw New InvalidDataException("TDS message type " & tipo)
                End Select
                Enviar()
            Loop
        Catch ex As Exception
            ' A broken or unserved message ends this connection only.
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex.Message)
        Finally
            red.Close()
            sqlite.Close()
        End Try
    End Sub

    ' The payload of one message, joined from its packets up to the one marked end of message.
    Private Function LeerMensaje(ByRef tipo As Integer, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim encabezado(7) As Byte
        Do
            If Not Leer(encabezado) Then Return Nothing
            If mensaje.Length = 0 Then tipo = encabezado(0) : estado = encabezado(1)
            Dim carga((encabezado(2) * 256 + encabezado(3)) - 9) As Byte
            If Not Leer(carga) Then Return Nothing
            mensaje.Write(carga, 0, carga.Length)
            If (encabezado(1) And 1) = 1 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function Leer(ByVal destino As Byte()) As Boolean
        Dim leidos = 0
        While leidos < destino.Length
            Dim n = red.Read(destino, leidos, destino.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ' Sends what the tokens wrote, as replies no bigger than the client's packet size.
    Private Sub Enviar()
        Dim todo = salida.ToArray()
        Dim maximo = tamPaquete - 8
        Dim desde = 0
        Dim numero As Byte = 1
        Do
            Dim n = Math.Min(maximo, todo.Length - desde)
            Dim ultimo = desde + n = todo.Length
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(ultimo, 1, 0)
            paquete(2) = CByte((n + 8) >> 8)
            paquete(3) = CByte((n + 8) And &HFF)
            paquete(6) = numero
            Array.Copy(todo, desde, paquete, 8, n)
            red.Write(paquete, 0, paquete.Length)
            numero = CByte((numero + 1) And &HFF)
            desde += n
            If ultimo Then Exit Do
        Loop
        salida.SetLength(0)
    End Sub

    Private Sub PreLogin()
        ' VERSION at offset 11, six bytes; ENCRYPTION at 17, one byte: not supported.
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
    End Sub

    Private Sub Login(ByVal r As BinaryReader)
        ' Only the packet size is read from LOGIN7. The user, password and requested database are
        ' not read, so every login succeeds and master is reported as the database, whereas SQL
        ' Server checks the login and switches to the requested database.
        r.BaseStream.Position = 8
        tamPaquete = r.ReadInt32()
        EnvChange(1, BVarChar("master"), BVarChar("master"))
        EnvChange(7, BVarByte(Intercalacion), BVarByte({}))
        Dim programa = BVarChar("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + programa.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(programa)
        w.Write(New Byte() {16, 0, 0, 0})
        EnvChange(4, BVarChar(tamPaquete.ToString()), BVarChar(tamPaquete.ToString()))
        Done(&HFD, 0, 0)
    End Sub

    Private Sub SaltarEncabezados(ByVal r As BinaryReader)
        r.BaseStream.Position = r.ReadInt32()
    End Sub

    ' sp_executesql: the statement, the parameters' declaration, then the parameters' values.
    Private Sub Rpc(ByVal r As BinaryReader)
        SaltarEncabezados(r)
        ' A procedure given by number (&HFFFF), and that number 10.
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New InvalidDataException("only sp_executesql is served")
        r.ReadUInt16()
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim parametro As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            If r.ReadByte() <> &HE7 Then Throw New InvalidDataException("only NVARCHAR parameters are served")
            Dim maximo = r.ReadUInt16()
            r.ReadBytes(5)
            valores.Add(New KeyValuePair(Of String, Object)(parametro, If(maximo = &HFFFF, LeerPlp(r), LeerTexto(r))))
        End While
        ' The second parameter, the declaration of types, is skipped. Every value reaches SQLite
        ' as text or null, whereas SQL Server converts each value to its declared type.
        Ejecutar(CStr(valores(0).Value), valores.Skip(2).ToDictionary(Function(p) p.Key, Function(p) p.Value), True)
    End Sub

    Private Function LeerTexto(ByVal r As BinaryReader) As String
        Dim largo = r.ReadUInt16()
        If largo = &HFFFF Then Return Nothing
        Return Encoding.Unicode.GetString(r.ReadBytes(largo))
    End Function

    Private Function LeerPlp(ByVal r As BinaryReader) As String
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim texto As New MemoryStream
        Do
            Dim trozo = r.ReadInt32()
            If trozo = 0 Then Return Encoding.Unicode.GetString(texto.ToArray())
            texto.Write(r.ReadBytes(trozo), 0, trozo)
        Loop
    End Function

    ' Transaction manager requests: 5 begins, 7 commits, 8 rolls back.
    Private Sub PeticionTransaccion(ByVal r As BinaryReader)
        SaltarEncabezados(r)
        ' The isolation level and name that follow a begin request are not read, unlike SQL
        ' Server, which applies the requested isolation level.
        Select Case r.ReadUInt16()
            Case 5
                Orden("BEGIN")
                enTransaccion = True
                transaccion += 1
                EnvChange(8, BVarByte(BitConverter.GetBytes(transaccion)), BVarByte({}))
            Case 7 : Terminar("COMMIT") : EnvChange(9, BVarByte({}), BVarByte(BitConverter.GetBytes(transaccion)))
            Case 8 : Terminar("ROLLBACK") : EnvChange(10, BVarByte({}), BVarByte(BitConverter.GetBytes(transaccion)))
            Case Else : Throw New InvalidDataException("transaction request not served")
        End Select
        Done(&HFD, 0, 0)
    End Sub

    Private Sub Terminar(ByVal sentencia As String)
        Orden(sentencia)
        enTransaccion = False
    End Sub

    Private Sub Orden(ByVal sql As String)
        Using cmd = sqlite.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs one statement and writes its rows, or its error, then DONE; in an RPC, DONEINPROC and DONEPROC.
    Private Sub Ejecutar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal enProc As Boolean)
        Dim fin As Byte = If(enProc, &HFF, &HFD)
        Try
            Using cmd = sqlite.CreateCommand()
                cmd.CommandText = TSql.Traducir(sql)
                For Each p In parametros
                    cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                Next
                ' NextResult is never called, so only one result set of a batch is sent, whereas
                ' SQL Server returns every result set.
                Using lector = cmd.ExecuteReader()
                    Dim cuenta As Long = lector.RecordsAffected
                    If lector.FieldCount > 0 Then
                        Dim filas As New List(Of Object())
                        While lector.Read()
                            Dim fila(lector.FieldCount - 1) As Object
                            lector.GetValues(fila)
                            filas.Add(fila)
                        End While
                        Resultado(lector, filas)
                        cuenta = filas.Count
                    End If
                    Done(fin, &H10, cuenta)
                End Using
            End Using
        Catch ex As Exception
            ErrorToken(ex.Message)
            Done(fin, 2, 0)
        End Try
        If enProc Then Done(&HFE, 0, 0)
    End Sub

    ' COLMETADATA and ROWs, one type a column that fits all its values: BIGINT when all are
    ' integers, FLOAT when all are numbers, else NVARCHAR(MAX).
    Private Sub Resultado(ByVal lector As SqliteDataReader, ByVal filas As List(Of Object()))
        Dim tipos(lector.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(lector.FieldCount))
        For c = 0 To lector.FieldCount - 1
            Dim columna = c
            Dim valores = filas.Select(Function(f) f(columna)).Where(Function(v) Not IsDBNull(v)).ToList()
            tipos(c) = If(valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long), &H26,
                       If(valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7))
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(tipos(c))
            If tipos(c) = &HE7 Then
                w.Write(UShort.MaxValue)
                w.Write(Intercalacion)
            Else
                w.Write(CByte(8))
            End If
            w.Write(BVarChar(lector.GetName(c)))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For c = 0 To fila.Length - 1
                Dim v = fila(c)
                If tipos(c) = &HE7 Then
                    If IsDBNull(v) Then
                        w.Write(ULong.MaxValue)
                    Else
                        Dim texto = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                        w.Write(CLng(texto.Length))
                        If texto.Length > 0 Then w.Write(texto.Length) : w.Write(texto)
                        w.Write(0)
                    End If
                ElseIf IsDBNull(v) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If tipos(c) = &H26 Then w.Write(CLng(v)) Else w.Write(Convert.ToDouble(v))
                End If
            Next
        Next
    End Sub

    Private Sub Done(ByVal token As Byte, ByVal estado As UShort, ByVal filas As Long)
        w.Write(token)
        w.Write(estado)
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Private Sub ErrorToken(ByVal mensaje As String)
        Dim servidor = BVarChar("stand-in")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + servidor.Length + 1 + 4))
        ' Every error goes out as number 50000, state 1, severity 16, with SQLite's message, not
        ' the number and severity SQL Server would give for the same failure.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(mensaje.Length))
        w.Write(Encoding.Unicode.GetBytes(mensaje))
        w.Write(servidor)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    Private Sub EnvChange(ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + nuevo.Length + viejo.Length))
        w.Write(tipo)
        w.Write(nuevo)
        w.Write(viejo)
    End Sub

    Private Shared Function BVarChar(ByVal texto As String) As Byte()
        Return New Byte() {CByte(texto.Length)}.Concat(Encoding.Unicode.GetBytes(texto)).ToArray()
    End Function

    Private Shared Function BVarByte(ByVal datos As Byte()) As Byte()
        Return New Byte() {CByte(datos.Length)}.Concat(datos).ToArray()
    End Function
End Class
