' Stand-in for SQL Server, which can't be had on these machines. It speaks the part of TDS 7.4 that
' Mono's System.Data.SqlClient uses (prelogin without encryption, login, SQL batches and
' sp_executesql calls) on 127.0.0.1, and hands every statement on to SQLite through Mono.Data.Sqlite.
' Usage: mono SqlServer.exe [--port N] [--db FILE] [--script FILE]...
'   --port  port to listen on (default 1433; 0 takes a free one)
'   --db    SQLite database file (default: a fresh database in memory)
'   --script SQL file run at start, in the order given (the schema, then any data)
Public Class Servidor
    Private Const TAMANO_PAQUETE As Integer = 4096
    ' SQL_Latin1_General_CP1_CI_AS, as the client expects it after login and in nvarchar columns.
    Private Shared ReadOnly COLACION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly base As SqliteConnection
    Private ReadOnly candado As New Object

    Public Shared Sub Main(ByVal args() As String)
        Dim puerto As Integer = 1433
        Dim archivo As String = ":memory:"
        Dim scripts As New List(Of String)
        For indice As Integer = 0 To args.Length - 2 Step 2
            Select Case args(indice)
                Case "--port" : puerto = CInt(args(indice + 1))
                Case "--db" : archivo = args(indice + 1)
                Case "--script" : scripts.Add(args(indice + 1))
            End Select
        Next
        Dim servidor As New Servidor(archivo, scripts.ToArray)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & servidor.Iniciar(puerto))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Opens the SQLite database and runs each script on it.
    ''' </summary>
    Public Sub New(ByVal archivo As String, ByVal ParamArray scripts() As String)
        base = New SqliteConnection("Data Source=" & archivo)
        base.Open()
        For Each script As String In scripts
            Using comando As New SqliteCommand(File.ReadAllText(script), base)
                comando.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Starts listening and serving in the background; returns the port it listens on.
    ''' </summary>
    Public Function Iniciar(ByVal puerto As Integer) As Integer
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Dim aceptar As New Thread(Sub()
                                      Do
                                          Dim cliente As TcpClient = escucha.AcceptTcpClient()
                                          Dim hilo As New Thread(Sub() Atender(cliente))
                                          hilo.IsBackground = True
                                          hilo.Start()
                                      Loop
                                  End Sub)
        aceptar.IsBackground = True
        aceptar.Start()
        Return CType(escucha.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Atender(ByVal cliente As TcpClient)
        Using cliente
            Dim red As NetworkStream = cliente.GetStream()
            Do
                Dim tipo As Byte
                Dim mensaje As Byte() = Leer_Mensaje(red, tipo)
                If mensaje Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12
                        ' PRELOGIN: version 11.0.3000, encryption not supported.
                        Enviar(red, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, &HB, &HB8, 0, 0, 2})
                    Case &H10
                        ' Any login is answered with success; no user name or password is read
                        ' here, whereas SQL Server checks them and can refuse the login.
                        Enviar(red, Respuesta_Login())
                    Case &H1
                        Dim inicio As Integer = BitConverter.ToInt32(mensaje, 0)
                        ' The batch text reaches SQLite as it is, so T-SQL syntax that SQLite
                        ' lacks, such as TOP, fails here, whereas SQL Server would run it.
                        Enviar(red, Ejecutar(Encoding.Unicode.GetString(mensaje, inicio, mensaje.Length - inicio), New List(Of SqliteParameter), False))
                    Case &H3
                        Enviar(red, Llamada_Rpc(mensaje))
                    Case Else
                        ' Attention and anything else are acknowledged with an empty DONE.
                        Dim salida As New BinaryWriter(New MemoryStream)
                        Escribir_Done(salida, &HFD, &H20, 0, 0)
                        Enviar(red, CType(salida.BaseStream, MemoryStream).ToArray)
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message; Nothing when the client has closed the connection.
    ''' </summary>
    Private Function Leer_Mensaje(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not Leer_Completo(red, cabecera, 8) Then Return Nothing
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Leer_Completo(red, datos, datos.Length) Then Return Nothing
            mensaje.Write(datos, 0, datos.Length)
            If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray
        Loop
    End Function

    Private Function Leer_Completo(ByVal red As Stream, ByVal buffer As Byte(), ByVal cuantos As Integer) As Boolean
        Dim leidos As Integer = 0
        While leidos < cuantos
            Dim n As Integer
            Try
                n = red.Read(buffer, leidos, cuantos - leidos)
            Catch ex As IOException
                Return False
            End Try
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal cuerpo As Byte())
        Dim posicion As Integer = 0
        Dim numero As Byte = 1
        Do
            Dim parte As Integer = Math.Min(TAMANO_PAQUETE - 8, cuerpo.Length - posicion)
            Dim ultimo As Boolean = posicion + parte = cuerpo.Length
            Dim largo As Integer = parte + 8
            red.Write(New Byte() {4, CByte(If(ultimo, 1, 0)), CByte(largo >> 8), CByte(largo And &HFF), 0, 0, numero, 0}, 0, 8)
            red.Write(cuerpo, posicion, parte)
            posicion += parte
            numero = CByte((numero + 1) And &HFF)
            If ultimo Then Exit Do
        Loop
        red.Flush()
    End Sub

    Private Function Respuesta_Login() As Byte()
        Dim salida As New BinaryWriter(New MemoryStream)
        ' ENVCHANGE of the collation, then LOGINACK for TDS 7.4, then DONE.
        salida.Write(New Byte() {&HE3, 8, 0, 7, 5})
        salida.Write(COLACION)
        salida.Write(CByte(0))
        Dim nombre As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        salida.Write(CByte(&HAD))
        salida.Write(CUShort(1 + 4 + 1 + nombre.Length + 4))
        salida.Write(New Byte() {1, &H74, 0, 0, 4, CByte(nombre.Length \ 2)})
        salida.Write(nombre)
        salida.Write(New Byte() {&HB, 0, &HB, &HB8})
        Escribir_Done(salida, &HFD, 0, 0, 0)
        Return CType(salida.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>
    ''' An sp_executesql call: the statement, its declarations, then one value for each @name.
    ''' </summary>
    Private Function Llamada_Rpc(ByVal mensaje As Byte()) As Byte()
        Dim lector As New BinaryReader(New MemoryStream(mensaje))
        lector.BaseStream.Position = lector.ReadInt32()
        ' The procedure name or id is read and discarded, so every RPC is run as if it were
        ' sp_executesql; SQL Server would run the procedure it names.
        If lector.ReadUInt16() = &HFFFF Then
            lector.ReadUInt16()
        Else
            lector.ReadBytes(lector.ReadUInt16() * 2)
        End If
        lector.ReadUInt16()
        Dim sql As String = Nothing
        Dim parametros As New List(Of SqliteParameter)
        Dim indice As Integer = 0
        While lector.BaseStream.Position < mensaje.Length
            Dim nombre As String = Encoding.Unicode.GetString(lector.ReadBytes(lector.ReadByte() * 2))
            ' The status byte of each parameter is skipped, so output parameters are never sent
            ' back, as SQL Server would send them.
            lector.ReadByte()
            Dim valor As Object = Leer_Valor(lector)
            If indice = 0 Then
                sql = CStr(valor)
            ElseIf indice > 1 Then
                parametros.Add(New SqliteParameter(nombre, valor))
            End If
            indice += 1
        End While
        Return Ejecutar(sql, parametros, True)
    End Function

    ''' <summary>
    ''' Reads a type and a value of an RPC parameter: nvarchar, ntext, integers, floats and bits.
    ''' </summary>
    Private Function Leer_Valor(ByVal lector As BinaryReader) As Object
        Dim tipo As Byte = lector.ReadByte()
        Select Case tipo
            Case &HE7, &HEF
                Dim maximo As Integer = lector.ReadUInt16()
                lector.ReadBytes(5)
                If maximo = &HFFFF Then
                    If lector.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim texto As New MemoryStream
                    Do
                        Dim parte As Integer = lector.ReadInt32()
                        If parte = 0 Then Exit Do
                        texto.Write(lector.ReadBytes(parte), 0, parte)
                    Loop
                    Return Encoding.Unicode.GetString(texto.ToArray)
                End If
                Dim largo As Integer = lector.ReadUInt16()
                If largo = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(lector.ReadBytes(largo))
            Case &H63
                lector.ReadInt32()
                lector.ReadBytes(5)
                Dim largo As Integer = lector.ReadInt32()
                If largo = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(lector.ReadBytes(largo))
            Case &H26, &H6D, &H68
                lector.ReadByte()
                Select Case lector.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(lector.ReadByte())
                    Case 2 : Return CLng(lector.ReadInt16())
                    Case 4 : Return If(tipo = &H6D, CObj(CDbl(lector.ReadSingle())), CObj(CLng(lector.ReadInt32())))
                    Case Else : Return If(tipo = &H6D, CObj(lector.ReadDouble()), CObj(lector.ReadInt64()))
                End Select
            Case Else
                ' Parameter types outside this list, such as datetime, decimal or varbinary, which
                ' SQL Server accepts, end in this exception.
                Throw New NotSupportedException("parameter type 0x" & Hex(tipo))
        End Select
    End Function

    ''' <summary>
    ''' Runs the SQL on SQLite and answers with one result set for each statement that gives one,
    ''' or with an error token when SQLite refuses it.
    ''' </summary>
    Private Function Ejecutar(ByVal sql As String, ByVal parametros As List(Of SqliteParameter), ByVal es_rpc As Boolean) As Byte()
        Dim fin As Byte = If(es_rpc, CByte(&HFF), CByte(&HFD))
        Dim salida As New BinaryWriter(New MemoryStream)
        ' Every client shares this one SQLite connection, one statement at a time, so transactions
        ' and temporary tables are not kept apart per session as they are on SQL Server.
        SyncLock candado
            Try
                Dim resultados As Integer = 0
                Dim cambios As Integer
                Using comando As New SqliteCommand(sql, base)
                    comando.Parameters.AddRange(parametros.ToArray)
                    Using lector As SqliteDataReader = comando.ExecuteReader()
                        Do
                            If lector.FieldCount > 0 Then
                                Escribir_Resultado(salida, lector, fin)
                                resultados += 1
                            End If
                        Loop While lector.NextResult()
                        cambios = Math.Max(lector.RecordsAffected, 0)
                    End Using
                End Using
                Escribir_Done(salida, fin, If(es_rpc, &H11, &H10), If(resultados > 0, &HC1, &HC3), cambios)
            Catch ex As Exception
                salida = New BinaryWriter(New MemoryStream)
                Escribir_Error(salida, ex.Message)
                Escribir_Done(salida, If(es_rpc, CByte(&HFE), CByte(&HFD)), 2, 0, 0)
                Return CType(salida.BaseStream, MemoryStream).ToArray
            End Try
        End SyncLock
        If es_rpc Then
            salida.Write(New Byte() {&H79, 0, 0, 0, 0})
            Escribir_Done(salida, &HFE, 0, 0, 0)
        End If
        Return CType(salida.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>
    ''' COLMETADATA, the rows and a DONE. A column is bigint when all its values are whole numbers,
    ''' float when any has decimals, else nvarchar; a column of NULLs takes its declared type.
    ''' </summary>
    Private Sub Escribir_Resultado(ByVal salida As BinaryWriter, ByVal lector As SqliteDataReader, ByVal fin As Byte)
        Dim filas As New List(Of Object())
        While lector.Read()
            Dim fila(lector.FieldCount - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        End While
        Dim tipos(lector.FieldCount - 1) As Byte
        For columna As Integer = 0 To lector.FieldCount - 1
            For Each fila As Object() In filas
                ' Column types come from the values, not from the table's definition; where SQL
                ' Server would send int, smallint or varchar, the client here receives Int64,
                ' Double or String.
                If Not IsDBNull(fila(columna)) Then tipos(columna) = Math.Max(tipos(columna), Tipo_Tds(fila(columna).GetType))
            Next
            If tipos(columna) = 0 Then tipos(columna) = Tipo_Tds(lector.GetFieldType(columna))
        Next

        salida.Write(CByte(&H81))
        salida.Write(CUShort(lector.FieldCount))
        For columna As Integer = 0 To lector.FieldCount - 1
            salida.Write(0)
            salida.Write(CUShort(9))
            salida.Write(tipos(columna))
            If tipos(columna) = &HE7 Then
                salida.Write(CUShort(8000))
                salida.Write(COLACION)
            Else
                salida.Write(CByte(8))
            End If
            Dim nombre As String = lector.GetName(columna)
            salida.Write(CByte(nombre.Length))
            salida.Write(Encoding.Unicode.GetBytes(nombre))
        Next

        For Each fila As Object() In filas
            salida.Write(CByte(&HD1))
            For columna As Integer = 0 To fila.Length - 1
                Dim valor As Object = fila(columna)
                If tipos(columna) = &HE7 Then
                    If IsDBNull(valor) Then
                        salida.Write(UShort.MaxValue)
                    Else
                        Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))
                        salida.Write(CUShort(texto.Length))
                        salida.Write(texto)
                    End If
                ElseIf IsDBNull(valor) Then
                    salida.Write(CByte(0))
                Else
                    salida.Write(CByte(8))
                    If tipos(columna) = &H6D Then salida.Write(Convert.ToDouble(valor)) Else salida.Write(Convert.ToInt64(valor))
                End If
            Next
        Next
        Escribir_Done(salida, fin, &H11, &HC1, filas.Count)
    End Sub

    ''' <summary>
    ''' Orders the TDS types so that the widest wins: bigint, then float, then nvarchar.
    ''' </summary>
    Private Function Tipo_Tds(ByVal tipo As Type) As Byte
        Select Case Type.GetTypeCode(tipo)
            Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64
                Return &H26
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return &H6D
            Case Else
                Return &HE7
        End Select
    End Function

    Private Sub Escribir_Done(ByVal salida As BinaryWriter, ByVal token As Byte, ByVal estado As Integer, ByVal comando As Integer, ByVal filas As Long)
        salida.Write(token)
        salida.Write(CUShort(estado))
        salida.Write(CUShort(comando))
        salida.Write(filas)
    End Sub

    Private Sub Escribir_Error(ByVal salida As BinaryWriter, ByVal mensaje As String)
        Dim texto As Byte() = Encoding.Unicode.GetBytes(mensaje)
        Dim servidor As Byte() = Encoding.Unicode.GetBytes("SqlServer")
        salida.Write(CByte(&HAA))
        salida.Write(CUShort(4 + 1 + 1 + 2 + texto.Length + 1 + servidor.Length + 1 + 4))
        ' Every error carries number 50000, state 1 and class 16, whatever SQLite refused, whereas
        ' SQL Server gives each error its own number.
        salida.Write(50000)
        salida.Write(CByte(1))
        salida.Write(CByte(16))
        salida.Write(CUShort(mensaje.Length))
        salida.Write(texto)
        salida.Write(CByte(servidor.Length \ 2))
        salida.Write(servidor)
        salida.Write(CByte(0))
        salida.Write(0)
    End Sub
End Class
