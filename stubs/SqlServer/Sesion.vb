' Part of the SQL Server stand-in (see Servidor.vb): one client's session on SQLite. Each base is
' the file <base>.db in the server's folder; Base.dbo.Table reaches that base's file. It rewrites
' into SQLite's SQL the T-SQL that the project uses: SET DATEFIRST, GETDATE(), CONVERT to DATE,
' VARCHAR and DATETIME, DATEPART(dw, ...), ISNULL, TOP n, and + between strings.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class Sesion
    Implements IDisposable

    Private Shared ReadOnly Simbolos As New Regex("--.*|'(?:[^']|'')*'|\d+\.\d+|[@\w]+|<=|>=|<>|!=|\S")
    Private ReadOnly carpeta As String, base As String
    Private ReadOnly conexion As SqliteConnection
    Private ReadOnly adjuntas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private primerDia As Integer = 7
    Private sentenciaActual As List(Of String), posicion As Integer

    Public Sub New(carpeta As String, base As String)
        Me.carpeta = carpeta
        Me.base = base
        conexion = New SqliteConnection("Data Source=" & Path.Combine(carpeta, base & ".db"))
        conexion.Open()
    End Sub

    ''' <summary>
    ''' Runs each statement of the batch, which ";" or GO end, and writes its results as TDS tokens.
    ''' </summary>
    Public Sub Lote(sql As String, parametros As Dictionary(Of String, Object), w As BinaryWriter)
        Dim sentencia As New List(Of String)
        For Each simbolo As String In Simbolos.Matches(sql).Cast(Of Match).Select(Function(m) m.Value).Concat({";"})
            If simbolo.StartsWith("--") Then Continue For
            ' GO ends a statement here wherever it appears; SQL Server itself does not know GO,
            ' which client tools strip out, and would reject it inside a batch.
            If simbolo = ";" OrElse simbolo.ToUpperInvariant = "GO" Then
                Correr(sentencia, parametros, w)
                sentencia = New List(Of String)
            Else
                sentencia.Add(simbolo)
            End If
        Next
    End Sub

    Public Sub Transaccion(pedido As Integer)
        ' Any request other than 5 and 7, a save point among them, rolls back the whole SQLite
        ' transaction, unlike SQL Server.
        Using comando As New SqliteCommand(If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK")), conexion)
            comando.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Correr(sentencia As List(Of String), parametros As Dictionary(Of String, Object), w As BinaryWriter)
        If sentencia.Count = 0 Then Return
        ' SET <option> <value>, which may open a batch without a ";" after it: only DATEFIRST counts.
        If sentencia(0).ToUpperInvariant = "SET" AndAlso sentencia.Count > 2 AndAlso sentencia(2) <> "=" Then
            ' Any other SET option is dropped without effect, where SQL Server would apply it to
            ' the session.
            If sentencia(1).ToUpperInvariant = "DATEFIRST" Then primerDia = Integer.Parse(sentencia(2))
            Correr(sentencia.Skip(3).ToList, parametros, w)
            Return
        End If
        sentenciaActual = sentencia
        posicion = 0
        Using comando As New SqliteCommand(String.Join(" ", Nivel()), conexion)
            For Each parametro As KeyValuePair(Of String, Object) In parametros
                Dim valor As Object = parametro.Value
                If TypeOf valor Is Date Then valor = CDate(valor).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                comando.Parameters.AddWithValue(parametro.Key, valor)
            Next
            Using lector As SqliteDataReader = comando.ExecuteReader()
                If lector.FieldCount = 0 Then
                    Servidor.Fin(w, 17, lector.RecordsAffected)
                    Return
                End If
                Dim filas As New List(Of Object())
                Do While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    filas.Add(fila)
                Loop
                Resultado(lector, filas, w)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROW tokens. A column takes the type of its first value that is not null:
    ''' int, float, datetime or, for anything else, nvarchar.
    ''' </summary>
    Private Shared Sub Resultado(lector As SqliteDataReader, filas As List(Of Object()), w As BinaryWriter)
        Dim tipos(lector.FieldCount - 1) As TypeCode
        w.Write(CByte(&H81)) : w.Write(CUShort(lector.FieldCount))
        For k As Integer = 0 To lector.FieldCount - 1
            Dim columna As Integer = k
            Dim primero As Object = filas.Select(Function(f) f(columna)).FirstOrDefault(Function(v) Not IsDBNull(v))
            tipos(k) = If(primero Is Nothing, TypeCode.String, Type.GetTypeCode(primero.GetType))
            w.Write(0) : w.Write(CUShort(1))
            Select Case tipos(k)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Boolean
                    tipos(k) = TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    tipos(k) = TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8})
                Case Else
                    tipos(k) = TypeCode.String : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            ' Like SQL Server, a column that is no plain name has none.
            Dim nombre As String = lector.GetName(k)
            If Not Regex.IsMatch(nombre, "^\w+$") Then nombre = ""
            w.Write(CByte(nombre.Length)) : w.Write(nombre.ToCharArray)
        Next
        For Each fila As Object() In filas
            w.Write(CByte(&HD1))
            For k As Integer = 0 To fila.Length - 1
                If IsDBNull(fila(k)) Then
                    If tipos(k) = TypeCode.String Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Dim valor As Object = Convert.ChangeType(fila(k), tipos(k), CultureInfo.InvariantCulture)
                Select Case tipos(k)
                    Case TypeCode.String
                        w.Write(CUShort(2 * CStr(valor).Length)) : w.Write(CStr(valor).ToCharArray)
                    Case TypeCode.DateTime
                        Dim fecha As Date = CDate(valor)
                        w.Write(CByte(8)) : w.Write((fecha.Date - New Date(1900, 1, 1)).Days) : w.Write(CInt(fecha.TimeOfDay.TotalMilliseconds * 0.3))
                    Case TypeCode.Int32
                        w.Write(CByte(4)) : w.Write(CInt(valor))
                    Case TypeCode.Int64
                        w.Write(CByte(8)) : w.Write(CLng(valor))
                    Case Else
                        w.Write(CByte(8)) : w.Write(CDbl(valor))
                End Select
            Next
        Next
        Servidor.Fin(w, 17, filas.Count)
    End Sub

    ''' <summary>
    ''' Translates the symbols from posicion up to the ")" that closes this level, or the end.
    ''' </summary>
    Private Function Nivel() As List(Of String)
        Dim piezas As New List(Of String), limite As String = Nothing
        Do While posicion < sentenciaActual.Count AndAlso sentenciaActual(posicion) <> ")"
            Dim simbolo As String = sentenciaActual(posicion), nombre As String = sentenciaActual(posicion).ToUpperInvariant
            posicion += 1
            If posicion < sentenciaActual.Count AndAlso sentenciaActual(posicion) = "(" AndAlso {"GETDATE", "ISNULL", "CONVERT", "DATEPART"}.Contains(nombre) Then
                posicion += 1
                Dim argumentos As New List(Of String) From {""}
                For Each pieza As String In Nivel()
                    If pieza = "," Then argumentos.Add("") Else argumentos(argumentos.Count - 1) &= " " & pieza
                Next
                posicion += 1
                piezas.Add(Funcion(nombre, argumentos.Select(Function(a) a.Trim).ToList))
            ElseIf simbolo = "(" Then
                piezas.Add("(" & String.Join(" ", Nivel()) & ")")
                posicion += 1
            ElseIf nombre = "TOP" Then
                limite = sentenciaActual(posicion)
                posicion += 1
            ElseIf posicion + 2 < sentenciaActual.Count AndAlso sentenciaActual(posicion) = "." AndAlso sentenciaActual(posicion + 1).ToUpperInvariant = "DBO" AndAlso sentenciaActual(posicion + 2) = "." Then
                piezas.Add(Adjuntar(simbolo) & "." & sentenciaActual(posicion + 3))
                posicion += 4
            ElseIf nombre = "DBO" AndAlso posicion < sentenciaActual.Count AndAlso sentenciaActual(posicion) = "." Then
                posicion += 1
            ElseIf simbolo = "+" AndAlso (EsTexto(piezas.LastOrDefault) OrElse (posicion < sentenciaActual.Count AndAlso EsTexto(sentenciaActual(posicion)))) Then
                piezas.Add("||")
            Else
                piezas.Add(simbolo)
            End If
        Loop
        If limite IsNot Nothing Then piezas.Add("LIMIT " & limite)
        Return piezas
    End Function

    Private Shared Function EsTexto(pieza As String) As Boolean
        Return pieza IsNot Nothing AndAlso (pieza.StartsWith("'") OrElse pieza.EndsWith(" AS TEXT)"))
    End Function

    Private Function Funcion(nombre As String, argumentos As List(Of String)) As String
        Select Case nombre
            Case "GETDATE"
                Return "datetime('now', 'localtime')"
            Case "ISNULL"
                Return "IFNULL(" & argumentos(0) & ", " & argumentos(1) & ")"
            Case "DATEPART" ' dw, numbered from the day that SET DATEFIRST gives.
                ' The datepart argument is ignored: every DATEPART gives the weekday here, while
                ' SQL Server also honours year, month, day and the rest.
                Return String.Format("((CAST(strftime('%w', {0}) AS INTEGER) + 7 - {1}) % 7 + 1)", argumentos(1), primerDia)
        End Select
        ' A third CONVERT argument, the style, is ignored here, while SQL Server formats the value
        ' by it.
        Select Case argumentos(0).Split(" "c)(0).ToUpperInvariant
            Case "DATE"
                Return "date(" & argumentos(1) & ")"
            Case "DATETIME" ' A number counts days from the base date 1900-01-01.
                If IsNumeric(argumentos(1)) Then Return "datetime('1900-01-01', '" & argumentos(1) & " days')"
                Return "datetime(" & argumentos(1) & ")"
            Case "VARCHAR", "NVARCHAR"
                Return "CAST(" & argumentos(1) & " AS TEXT)"
        End Select
        Return "CAST(" & argumentos(1) & " AS " & argumentos(0) & ")"
    End Function

    ''' <summary>
    ''' The schema name under which another base's file is attached; main for the session's own.
    ''' </summary>
    Private Function Adjuntar(otra As String) As String
        If otra.Equals(base, StringComparison.OrdinalIgnoreCase) Then Return "main"
        If adjuntas.Add(otra) Then
            Using comando As New SqliteCommand("ATTACH DATABASE @archivo AS " & otra, conexion)
                comando.Parameters.AddWithValue("@archivo", Path.Combine(carpeta, otra & ".db"))
                comando.ExecuteNonQuery()
            End Using
        End If
        Return otra
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        conexion.Dispose()
    End Sub

End Class
