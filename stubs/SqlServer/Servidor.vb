' A stand-in for SQL Server, written for this project's tests and tries; it is not SQL Server.
' It listens on 127.0.0.1 and speaks the part of TDS 7.4 that Mono's System.Data.SqlClient uses:
' PRELOGIN (no encryption), LOGIN7, SQL batches, RPC sp_executesql and the requests that begin,
' commit and roll back a transaction. Sesion runs the SQL on SQLite.
'   SqlServerSustituto.exe <port> <folder> [<base>=<T-SQL script> ...]
Imports System.Net
Imports System.Net.Sockets

Public Class Servidor

    Private ReadOnly escucha As TcpListener
    Private ReadOnly carpeta As String

    Public Shared Sub Main(args As String())
        Dim servidor As New Servidor(Integer.Parse(args(0)), args(1))
        For Each script As String In args.Skip(2)
            Dim partes As String() = script.Split({"="c}, 2)
            servidor.Ejecutar(partes(0), File.ReadAllText(partes(1)))
        Next
        Console.WriteLine("Escuchando en 127.0.0.1,{0}", servidor.Puerto)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on the port given (0 takes a free one); each base is the file base.db in carpeta.
    ''' </summary>
    Public Sub New(puerto As Integer, carpeta As String)
        Me.carpeta = carpeta
        Directory.CreateDirectory(carpeta)
        escucha = New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Threading.Tasks.Task.Run(AddressOf Aceptar)
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return DirectCast(escucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Runs a T-SQL script into a base.
    ''' </summary>
    Public Sub Ejecutar(base As String, sql As String)
        Using sesion As New Sesion(carpeta, base)
            sesion.Lote(sql, New Dictionary(Of String, Object), New BinaryWriter(Stream.Null))
        End Using
    End Sub

    Private Sub Aceptar()
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Dim sesion As Sesion = Nothing
        Try
            Using flujo As NetworkStream = cliente.GetStream()
                Dim tipo As Byte, datos As Byte() = Leer(flujo, tipo)
                Do Until datos Is Nothing
                    Dim salida As New MemoryStream, w As New BinaryWriter(salida, Encoding.Unicode)
                    Try
                        Select Case tipo
                            Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT and MARS.
                                w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
                            Case &H10 ' LOGIN7: the database that it names is the default one.
                                Dim base As String = Encoding.Unicode.GetString(datos, BitConverter.ToUInt16(datos, 68), 2 * BitConverter.ToUInt16(datos, 70))
                                sesion = New Sesion(carpeta, If(base = "", "master", base))
                                Cambio(w, 1, Encoding.Unicode.GetBytes(base), 2)
                                Cambio(w, 7, New Byte() {9, 4, &HD0, 0, &H34}, 1)
                                Dim nombre As Byte() = Encoding.Unicode.GetBytes("SqlServerSustituto")
                                w.Write(CByte(&HAD)) : w.Write(CUShort(10 + nombre.Length))
                                w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(nombre.Length \ 2)}) : w.Write(nombre)
                                w.Write(New Byte() {16, 0, 0, 0})
                            Case 1 ' SQL batch, after ALL_HEADERS.
                                Dim inicio As Integer = BitConverter.ToInt32(datos, 0)
                                sesion.Lote(Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), New Dictionary(Of String, Object), w)
                            Case 3 ' RPC: sp_executesql @stmt, @params, then the parameters' values.
                                Dim p As Integer = BitConverter.ToInt32(datos, 0) + 2
                                ' Only sp_executesql is served here; SQL Server runs any procedure
                                ' named or numbered in an RPC request, while here every other one
                                ' ends in an error.
                                If BitConverter.ToUInt16(datos, p - 2) <> &HFFFF OrElse BitConverter.ToUInt16(datos, p) <> 10 Then Throw New NotSupportedException("Solo sp_executesql.")
                                p += 4
                                Dim valores As New List(Of KeyValuePair(Of String, Object))
                                Do While p < datos.Length
                                    Dim nombreParametro As String = Encoding.Unicode.GetString(datos, p + 1, 2 * datos(p))
                                    p += 1 + 2 * datos(p)
                                    valores.Add(New KeyValuePair(Of String, Object)(nombreParametro, Valor(datos, p)))
                                Loop
                                sesion.Lote(CStr(valores(0).Value), valores.Skip(2).ToDictionary(Function(v) v.Key, Function(v) v.Value), w)
                            Case &HE ' Transaction manager: 5 begins, 7 commits, 8 rolls back.
                                Dim pedido As Integer = BitConverter.ToUInt16(datos, BitConverter.ToInt32(datos, 0))
                                Dim descriptor As Byte() = BitConverter.GetBytes(1L)
                                sesion.Transaccion(pedido)
                                If pedido = 5 Then
                                    Cambio(w, 8, descriptor, 1)
                                Else
                                    Cambio(w, pedido + 2, New Byte() {}, 1, descriptor)
                                End If
                            Case Else
                                ' Other packet types, such as the attention that cancels a running
                                ' request, end in an error here, while SQL Server answers them.
                                Throw New NotSupportedException("Paquete " & tipo)
                        End Select
                        If tipo <> &H12 Then Fin(w, 0, 0)
                    Catch ex As Exception When tipo <> &H12
                        Dim mensaje As String = ex.Message
                        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * mensaje.Length))
                        ' Every error goes back as number 50000 with state 1 and class 16,
                        ' whatever failed, while SQL Server reports the number and severity of the
                        ' actual error.
                        w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(mensaje.Length)) : w.Write(mensaje.ToCharArray)
                        w.Write(New Byte() {0, 0}) : w.Write(1)
                        Fin(w, 2, 0)
                    End Try
                    Enviar(flujo, salida.ToArray)
                    datos = Leer(flujo, tipo)
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        Finally
            If sesion IsNot Nothing Then sesion.Dispose()
            cliente.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A parameter's TYPE_INFO and value: int, datetime or nvarchar, the types that the project sends.
    ''' </summary>
    Private Shared Function Valor(datos As Byte(), ByRef p As Integer) As Object
        Dim tipo As Byte = datos(p + 1)
        p += 3
        If tipo = &HE7 OrElse tipo = &HEF Then
            Dim largo As Integer = BitConverter.ToUInt16(datos, p + 6)
            p += 8
            If largo = &HFFFF Then Return DBNull.Value
            p += largo
            Return Encoding.Unicode.GetString(datos, p - largo, largo)
        End If
        Dim n As Integer = datos(p), i As Integer = p + 1
        p = i + n
        If n = 0 Then Return DBNull.Value
        Select Case tipo
            Case &H26 ' INTN
                Return If(n = 8, BitConverter.ToInt64(datos, i), BitConverter.ToInt32(datos, i))
            Case &H6F ' DATETIMN, 8 bytes: days since 1900-01-01 and 300ths of a second.
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(datos, i)).AddMilliseconds(BitConverter.ToUInt32(datos, i + 4) * 10 / 3)
        End Select
        ' Parameters of any other type are refused, while SQL Server accepts every type that TDS
        ' carries.
        Throw New NotSupportedException("Tipo " & tipo)
    End Function

    Private Shared Sub Cambio(w As BinaryWriter, tipo As Integer, nuevo As Byte(), unidad As Integer, Optional viejo As Byte() = Nothing)
        If viejo Is Nothing Then viejo = New Byte() {}
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + nuevo.Length + viejo.Length))
        w.Write(CByte(tipo)) : w.Write(CByte(nuevo.Length \ unidad)) : w.Write(nuevo)
        w.Write(CByte(viejo.Length)) : w.Write(viejo)
    End Sub

    ''' <summary>
    ''' DONE: estado 1 more follows, 2 error, 16 filas counts.
    ''' </summary>
    Friend Shared Sub Fin(w As BinaryWriter, estado As Integer, filas As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(estado)) : w.Write(CUShort(0)) : w.Write(filas)
    End Sub

    ''' <summary>
    ''' A whole message, from as many packets as it takes; Nothing once the client has closed.
    ''' </summary>
    Private Shared Function Leer(flujo As Stream, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream, cabecera(7) As Byte
        Do
            If Not Completo(flujo, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Completo(flujo, cuerpo) Then Return Nothing
            datos.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return datos.ToArray
    End Function

    Private Shared Function Completo(flujo As Stream, datos As Byte()) As Boolean
        Dim leidos As Integer = 0
        Do While leidos < datos.Length
            Dim n As Integer = flujo.Read(datos, leidos, datos.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        Loop
        Return True
    End Function

    Private Shared Sub Enviar(flujo As Stream, datos As Byte())
        Dim enviados As Integer = 0, numero As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, datos.Length - enviados)
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(enviados + n = datos.Length, 1, 0)
            paquete(2) = (n + 8) >> 8
            paquete(3) = (n + 8) And 255
            paquete(6) = numero Mod 256
            Array.Copy(datos, enviados, paquete, 8, n)
            flujo.Write(paquete, 0, paquete.Length)
            enviados += n
            numero += 1
        Loop Until enviados = datos.Length
    End Sub

End Class
