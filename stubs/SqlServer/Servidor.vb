' Stand-in for Microsoft SQL Server, for SentCobranzas' tests and example: speaks the part of TDS 7.4
' that System.Data.SqlClient uses with this library and hands every statement on to MariaDB.
' Usage: SqlServer.exe <port> <MariaDB connection string>; it listens on 127.0.0.1 alone.
Module Servidor
    Sub Main(ByVal args As String())
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Do
            Dim sesion As New Sesion(escucha.AcceptTcpClient(), args(1))
            Dim hilo As New Thread(AddressOf sesion.Atender)
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module

' One client connection, with its own MariaDB connection.
Public Class Sesion
    Const TamanoPaquete As Integer = 4096
    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x409, case- and accent-insensitive, sort id 52.
    Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ''' <summary>
    ''' Index 5 is SNAPSHOT in TDS. Here it becomes MariaDB's REPEATABLE READ, while SQL Server runs
    ''' such a transaction on row versions.
    ''' </summary>
    Shared ReadOnly Niveles As String() = {"", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "REPEATABLE READ"}

    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private ReadOnly db As MySqlConnection
    Private salida As MemoryStream
    Private numeroTransaccion As Long

    Public Sub New(ByVal cliente As TcpClient, ByVal cadena As String)
        Me.cliente = cliente
        red = cliente.GetStream()
        db = New MySqlConnection(cadena)
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte
                Dim mensaje As Byte() = Leer(tipo)
                If mensaje Is Nothing Then Exit Do
                salida = New MemoryStream
                Select Case tipo
                    Case &H12 : PreLogin()
                    Case &H10 : Login()
                    Case &H1
                        Dim p As Integer = Cabeceras(mensaje)
                        Ejecutar(Encoding.Unicode.GetString(mensaje, p, mensaje.Length - p), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), False)
                    Case &H3 : Rpc(mensaje)
                    Case &HE : Transaccion(mensaje)
                    Case &H6 : Fin(&HFD, &H20, 0, 0)
                End Select
                Enviar(salida.ToArray())
            Loop
        Catch ex As IOException
        Finally
            db.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' A whole message: its packets, up to the one marked last.
    Private Function Leer(ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerTodo(cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not LeerTodo(cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function LeerTodo(ByVal datos As Byte()) As Boolean
        Dim leidos As Integer
        While leidos < datos.Length
            Dim n As Integer = red.Read(datos, leidos, datos.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    Private Sub Enviar(ByVal datos As Byte())
        Dim desde, numero As Integer
        Do
            Dim largo As Integer = Math.Min(TamanoPaquete - 8, datos.Length - desde)
            numero += 1
            Dim ultimo As Boolean = desde + largo = datos.Length
            Dim cabecera As Byte() = {4, CByte(If(ultimo, 1, 0)), CByte((largo + 8) >> 8), CByte((largo + 8) And 255), 0, 0, CByte(numero And 255), 0}
            red.Write(cabecera, 0, 8)
            red.Write(datos, desde, largo)
            desde += largo
            If ultimo Then Exit Do
        Loop
    End Sub

    ' The offset past ALL_HEADERS, whose first DWORD is its own length.
    Private Shared Function Cabeceras(ByVal m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)
    End Function

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2: not supported, so no TLS), INSTOPT and MARS, then the terminator.
        Dim opciones As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF}
        Bytes(opciones)
        Bytes({15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login()
        Try
            ' Nothing of the login record is read. Any user, password or database is accepted and
            ' the session uses the connection string's database, where SQL Server checks the
            ' credentials and refuses a bad login with error 18456.
            db.Open()
            ' Not strict, so that '' for a DATETIME is stored, as SQL Server stores it as 1900-01-01; MariaDB
            ' keeps it as its zero date, which Filas gives back as 1900-01-01. This also lets through, where
            ' SQL Server gives an error: text that is too long (cut), a number out of range
            ' (clipped), text that is no number or date (0 or the zero date), and division by zero (NULL).
            ' A style-103 CONVERT of the zero date reads 00/00/0000. Syntax errors are errors still.
            Using cmd As New MySqlCommand("SET SESSION sql_mode = 'PIPES_AS_CONCAT,NO_BACKSLASH_ESCAPES,NO_ENGINE_SUBSTITUTION'", db)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As MySqlException
            Errores(18456, ex.Message)
            Fin(&HFD, 2, 0, 0)
            Return
        End Try
        CambioEntorno(1, BVarchar(db.Database), BVarchar(""))
        CambioEntorno(7, BVarbyte(Intercalacion), BVarbyte({}))
        ' The packet size is fixed at 4096 whatever the login asked for, where SQL Server grants
        ' the client's requested size.
        CambioEntorno(4, BVarchar(CStr(TamanoPaquete)), BVarchar(CStr(TamanoPaquete)))
        Dim acuse As New MemoryStream
        acuse.WriteByte(1)
        acuse.Write({&H74, 0, 0, 4}, 0, 4)
        Dim nombre As Byte() = BVarchar("SQL Server")
        acuse.Write(nombre, 0, nombre.Length)
        acuse.Write({15, 0, 7, &HD0}, 0, 4)
        Bytes({&HAD})
        Corto(CInt(acuse.Length))
        Bytes(acuse.ToArray())
        Fin(&HFD, 0, 0, 0)
    End Sub

    ' sp_executesql: the statement, the parameters' declaration, then the parameters by name,
    ' all of them text (NVARCHAR, NVARCHAR(MAX) or NTEXT, and their one-byte forms).
    Private Sub Rpc(ByVal m As Byte())
        Dim p As Integer = Cabeceras(m)
        Dim largo As Integer = BitConverter.ToUInt16(m, p)
        p += If(largo = &HFFFF, 4, 2 + largo * 2) + 2
        Dim sentencia As String = Nothing
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim orden As Integer
        While p < m.Length
            Dim nombre As String = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
            p += 1 + m(p) * 2 + 1
            Dim tipo As Byte = m(p)
            Dim texto As Byte() = Nothing
            If tipo = &H63 OrElse tipo = &H23 Then
                largo = BitConverter.ToInt32(m, p + 10)
                p += 14
                If largo >= 0 Then texto = Parte(m, p, largo) : p += largo
            ElseIf Array.IndexOf(New Byte() {&HE7, &HEF, &HA7, &HAF}, tipo) < 0 Then
                Errores(8016, "The stand-in takes text parameters only (type 0x" & tipo.ToString("X2") & ")")
                Bytes({&H79, 0, 0, 0, 0})
                Fin(&HFE, 2, 0, 0)
                Return
            ElseIf BitConverter.ToUInt16(m, p + 1) = &HFFFF Then
                p += 16
                If BitConverter.ToInt64(m, p - 8) <> -1 Then
                    Dim plp As New MemoryStream
                    Do
                        largo = BitConverter.ToInt32(m, p)
                        plp.Write(m, p + 4, largo)
                        p += 4 + largo
                    Loop Until largo = 0
                    texto = plp.ToArray()
                End If
            Else
                largo = BitConverter.ToUInt16(m, p + 8)
                p += 10
                If largo <> &HFFFF Then texto = Parte(m, p, largo) : p += largo
            End If
            Dim valor As String = Nothing
            If texto IsNot Nothing Then
                valor = If(tipo = &HA7 OrElse tipo = &HAF OrElse tipo = &H23, Encoding.GetEncoding(1252), Encoding.Unicode).GetString(texto)
            End If
            If orden = 0 Then
                sentencia = valor
            ElseIf orden > 1 Then
                valores(nombre) = If(valor Is Nothing, "NULL", "'" & valor.Replace("'", "''") & "'")
            End If
            orden += 1
        End While
        Ejecutar(sentencia, valores, True)
    End Sub

    Private Shared Function Parte(ByVal m As Byte(), ByVal desde As Integer, ByVal largo As Integer) As Byte()
        Dim resultado(largo - 1) As Byte
        Array.Copy(m, desde, resultado, 0, largo)
        Return resultado
    End Function

    ' Transaction manager requests: begin (5), commit (7) and rollback (8, also by name).
    Private Sub Transaccion(ByVal m As Byte())
        Dim p As Integer = Cabeceras(m)
        Dim descriptor As Byte() = BitConverter.GetBytes(numeroTransaccion)
        Try
            ' Other requests, such as a save point (9), do nothing and are answered with a plain
            ' DONE, where SQL Server carries them out.
            Select Case BitConverter.ToUInt16(m, p)
                Case 5
                    Dim nivel As Byte = m(p + 2)
                    If nivel > 0 Then Sql("SET TRANSACTION ISOLATION LEVEL " & Niveles(nivel))
                    Sql("START TRANSACTION")
                    numeroTransaccion += 1
                    CambioEntorno(8, BVarbyte(BitConverter.GetBytes(numeroTransaccion)), BVarbyte({}))
                Case 7
                    Sql("COMMIT")
                    CambioEntorno(9, BVarbyte({}), BVarbyte(descriptor))
                Case 8
                    Sql("ROLLBACK")
                    CambioEntorno(10, BVarbyte({}), BVarbyte(descriptor))
            End Select
            Fin(&HFD, 0, 0, 0)
        Catch ex As MySqlException
            ' Error numbers are MariaDB's own, not SQL Server's, so a client testing for a SQL
            ' Server error number will not see it.
            Errores(ex.Number, ex.Message)
            Fin(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub Sql(ByVal texto As String)
        Using cmd As New MySqlCommand(texto, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs a batch (or sp_executesql's statement) and answers with its results.
    Private Sub Ejecutar(ByVal sentencia As String, ByVal valores As Dictionary(Of String, String), ByVal rpc As Boolean)
        Dim hecho As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim afectadas As Integer = -1
        Dim estado As Integer = 0
        Try
            Using cmd As New MySqlCommand(Traducir(sentencia, valores), db)
                Using r As MySqlDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Filas(r, hecho)
                    Loop While r.NextResult()
                    afectadas = r.RecordsAffected
                End Using
            End Using
        Catch ex As MySqlException
            Errores(ex.Number, ex.Message)
            estado = 2
        End Try
        If afectadas >= 0 Then estado = estado Or &H10
        If rpc Then
            Bytes({&H79, 0, 0, 0, 0})
            hecho = &HFE
        End If
        Fin(hecho, estado, 0, Math.Max(afectadas, 0))
    End Sub

    ' COLMETADATA, one ROW a row, and DONE with the count: decimals as NUMERIC with their scale,
    ' integers, floats, dates as DATETIME and everything else as NVARCHAR.
    Private Sub Filas(ByVal r As MySqlDataReader, ByVal hecho As Byte)
        Dim esquema As DataTable = r.GetSchemaTable()
        Dim tipos(r.FieldCount - 1) As Type
        Dim escalas(r.FieldCount - 1) As Integer
        Bytes({&H81})
        Corto(r.FieldCount)
        For i As Integer = 0 To r.FieldCount - 1
            tipos(i) = r.GetFieldType(i)
            Bytes({0, 0, 0, 0, 1, 0})
            Select Case Type.GetTypeCode(tipos(i))
                Case TypeCode.Decimal
                    Dim escala As Object = esquema.Rows(i)("NumericScale")
                    escalas(i) = If(IsDBNull(escala), 10, Math.Min(CInt(escala), 28))
                    Bytes({&H6C, 17, 38, CByte(escalas(i))})
                Case TypeCode.Int64, TypeCode.UInt64, TypeCode.UInt32 : Bytes({&H26, 8})
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.UInt16, TypeCode.Byte, TypeCode.SByte : Bytes({&H26, 4})
                Case TypeCode.Double, TypeCode.Single : Bytes({&H6D, 8})
                ' A DATE column also goes out as DATETIME, where SQL Server sends each of its date
                ' types as that type.
                Case TypeCode.DateTime : Bytes({&H6F, 8})
                Case Else
                    tipos(i) = GetType(String)
                    ' Any other column, such as a time or binary one, goes out as NVARCHAR text,
                    ' where SQL Server sends it in its own type.
                    Bytes({&HE7, &H40, &H1F})
                    Bytes(Intercalacion)
            End Select
            Bytes(BVarchar(r.GetName(i)))
        Next
        Dim cuenta As Long
        While r.Read()
            cuenta += 1
            Bytes({&HD1})
            For i As Integer = 0 To r.FieldCount - 1
                Dim valor As Object = r.GetValue(i)
                Dim codigo As TypeCode = Type.GetTypeCode(tipos(i))
                If IsDBNull(valor) Then
                    If codigo = TypeCode.String Then Corto(&HFFFF) Else Bytes({0})
                    Continue For
                End If
                Select Case codigo
                    Case TypeCode.Decimal
                        Dim numero As Decimal = Math.Round(CDec(valor), escalas(i))
                        Dim digitos As String = Math.Abs(numero).ToString("F" & escalas(i), CultureInfo.InvariantCulture).Replace(".", "")
                        Dim magnitud(15) As Byte
                        Dim bytesNumero As Byte() = BigInteger.Parse(digitos).ToByteArray()
                        Array.Copy(bytesNumero, magnitud, Math.Min(16, bytesNumero.Length))
                        Bytes({17, CByte(If(numero < 0, 0, 1))})
                        Bytes(magnitud)
                    Case TypeCode.Int64, TypeCode.UInt64, TypeCode.UInt32
                        Bytes({8})
                        Bytes(BitConverter.GetBytes(Convert.ToInt64(valor)))
                    Case TypeCode.Double, TypeCode.Single
                        Bytes({8})
                        Bytes(BitConverter.GetBytes(Convert.ToDouble(valor)))
                    Case TypeCode.DateTime
                        Dim fecha As DateTime = CDate(valor)
                        ' MariaDB's zero date (read as DateTime.MinValue) stands for SQL Server's 1900-01-01.
                        If fecha = DateTime.MinValue Then fecha = New DateTime(1900, 1, 1)
                        Bytes({8})
                        Bytes(BitConverter.GetBytes((fecha.Date - New DateTime(1900, 1, 1)).Days))
                        Bytes(BitConverter.GetBytes(CInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3))))
                    Case TypeCode.String
                        Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(valor, CultureInfo.InvariantCulture))
                        Corto(texto.Length)
                        Bytes(texto)
                    Case Else
                        Bytes({4})
                        Bytes(BitConverter.GetBytes(Convert.ToInt32(valor)))
                End Select
            Next
        End While
        Fin(hecho, &H11, &HC1, cuenta)
    End Sub

    Private Sub Errores(ByVal numero As Integer, ByVal mensaje As String)
        Dim cuerpo As New MemoryStream
        cuerpo.Write(BitConverter.GetBytes(numero), 0, 4)
        ' Severity is always 16 and state 1 whatever the error, where SQL Server reports each
        ' error's own.
        cuerpo.Write({1, 16}, 0, 2)
        Dim texto As Byte() = Encoding.Unicode.GetBytes(mensaje)
        cuerpo.Write(BitConverter.GetBytes(CShort(mensaje.Length)), 0, 2)
        cuerpo.Write(texto, 0, texto.Length)
        cuerpo.Write({0, 0, 1, 0, 0, 0}, 0, 6)
        Bytes({&HAA})
        Corto(CInt(cuerpo.Length))
        Bytes(cuerpo.ToArray())
    End Sub

    Private Sub CambioEntorno(ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        Bytes({&HE3})
        Corto(1 + nuevo.Length + viejo.Length)
        Bytes({tipo})
        Bytes(nuevo)
        Bytes(viejo)
    End Sub

    Private Sub Fin(ByVal token As Byte, ByVal estado As Integer, ByVal comando As Integer, ByVal filas As Long)
        Bytes({token})
        Corto(estado)
        Corto(comando)
        Bytes(BitConverter.GetBytes(filas))
    End Sub

    Private Shared Function BVarchar(ByVal texto As String) As Byte()
        Return BVarbyte(Encoding.Unicode.GetBytes(texto), texto.Length)
    End Function

    Private Shared Function BVarbyte(ByVal datos As Byte(), Optional ByVal largo As Integer = -1) As Byte()
        Dim resultado(datos.Length) As Byte
        resultado(0) = CByte(If(largo < 0, datos.Length, largo))
        datos.CopyTo(resultado, 1)
        Return resultado
    End Function

    Private Sub Corto(ByVal valor As Integer)
        Bytes({CByte(valor And 255), CByte((valor >> 8) And 255)})
    End Sub

    Private Sub Bytes(ByVal datos As Byte())
        salida.Write(datos, 0, datos.Length)
    End Sub
End Class
