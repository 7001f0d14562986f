''' <summary>
''' Tests Form1 against a real local PostgreSQL pair: the branch database senet and central_db. Each
''' sincroniza test seeds tables through ejecuta, runs the built program as a separate process under
''' mono with a branch key saved through SaveSetting, then reads central_db back through consulta as
''' pipe-joined rows and compares whole row lists. The rows from centralConFilasAnteriores, one for
''' T01 and one for OTRA in each table, show which central rows a run replaced and which it kept.
''' The tests share the registry settings and both databases, so each sincroniza test resets
''' central_db first.
''' </summary>
Public Class Form1Tests

    Private Const Senet As String = "Host=127.0.0.1;Username=postgres;Password=YOUR_LOCAL_DB_PASSWORD;Database=senet"
    Private Const Central As String = "Host=127.0.0.1;Username=sync_user;Password=YOUR_SERVER_DB_PASSWORD;Database=central_db"

    <Fact>
    Public Sub compruebaConexion_ServidorResponde()
        SaveSetting("Prendario", "Keys", "ServerPrendario", "127.0.0.1")
        Using servidor As New Net.HttpListener
            servidor.Prefixes.Add("http://127.0.0.1:80/")
            servidor.Start()
            ' Answers exactly one request by closing an empty response; the later Wait shows that
            ' compruebaConexion reached this listener.
            Dim respuesta = Task.Run(Sub() servidor.GetContext().Response.Close())
            ' Si falla muestra un MsgBox que espera un clic: se corre aparte y con límite de tiempo
            Dim conexion = Task.Run(Function() New Form1().compruebaConexion())
            ' AndAlso reads Result only if the task finished within 30 seconds, so a hung check
            ' fails the test instead of blocking it.
            Assert.True(conexion.Wait(30000) AndAlso conexion.Result)
            Assert.True(respuesta.Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub sincroniza_CopiaLaSucursalAlCentralYTermina()
        ejecuta(Senet, "delete from contratos; delete from prendas_group")
        ' 2001 binds to p0, and Fecha, as p4, fills both the fifth and seventh columns. The
        ' apostrophes here and in Reloj de 3' must arrive unchanged in central.
        ejecuta(Senet, Contrato, 2001, "CURP2001", "T01", 1, Fecha, "O'Brien", Fecha.AddMonths(1), 1, 15, 30)
        ' Un contrato sin vencimiento ni segundo día
        ejecuta(Senet, Contrato, 2002, "CURP2002", "T01", 2, Fecha, "cajero", DBNull.Value, 2, 7, DBNull.Value)
        Const prenda As String = "insert into prendas_group values (@p0, @p0, @p1, 10, 500, @p2, 'EMPEÑADA', @p3)"
        ejecuta(Senet, prenda, 1, "ORO", "Reloj de 3'", 2000)
        ejecuta(Senet, prenda, 2, "HERRAMIENTA", "Taladro", DBNull.Value)
        centralConFilasAnteriores()

        ' La clave de la sucursal en minúsculas: el central la guarda y la borra en mayúsculas
        Assert.Equal(0, sincroniza("t01"))

        Assert.Equal(consulta(Senet, "select * from contratos where contrato = 2001"),
                     consulta(Central, "select * from contratos where contrato = 2001"))
        ' consulta writes NULL as an empty string, so "|0" means vencimiento stayed NULL while
        ' dia2 arrived as 0.
        Assert.Equal({"|0"}, consulta(Central, "select vencimiento, dia2 from contratos where contrato = 2002"))
        Assert.Equal({"2001|T01", "2002|T01", "9002|OTRA"}, consulta(Central, "select contrato, sucursal from contratos order by contrato"))
        ' Only copied rows carry today's date: row 9 of OTRA keeps Fecha, and row 8 of T01 is
        ' gone.
        Assert.Equal({"1|ORO|Reloj de 3'|2000|True|T01", "2|HERRAMIENTA|Taladro|0|True|T01", "9|PLATA|Cadena|10|False|OTRA"},
                     consulta(Central, "select numero, categoria, descripcion, precio, fecha = current_date, sucursal from prendas order by numero"))
    End Sub

    <Fact>
    Public Sub sincroniza_SinFilasBorraLasDeLaSucursalYTermina()
        ejecuta(Senet, "delete from contratos; delete from prendas_group")
        centralConFilasAnteriores()

        Assert.Equal(0, sincroniza("T01"))

        Assert.Equal({"9002|OTRA"}, consulta(Central, "select contrato, sucursal from contratos"))
        Assert.Equal({"9|OTRA"}, consulta(Central, "select numero, sucursal from prendas"))
    End Sub

    <Fact>
    Public Sub sincroniza_SiNoLeeLaSucursalConservaElCentral()
        centralConFilasAnteriores()

        ' Sin Server no hay base local que leer: falla después del delete
        SaveSetting("Prendario", "Keys", "Server", "")
        Try
            ' Any nonzero exit code passes; the Finally restores Server so later tests can reach
            ' the local database.
            Assert.NotEqual(0, sincroniza("T01"))
        Finally
            SaveSetting("Prendario", "Keys", "Server", "127.0.0.1")
        End Try

        ' 9001 still being present shows that the failed run left the T01 rows in central.
        Assert.Equal({"9001|T01", "9002|OTRA"}, consulta(Central, "select contrato, sucursal from contratos order by contrato"))
    End Sub

    Private Shared ReadOnly Fecha As New Date(2026, 11, 2)
    Private Const Contrato As String = "insert into contratos values (@p0, @p1, @p2, @p3, @p4, @p5, @p4, @p6, @p7, @p8, @p9)"

    Private Sub centralConFilasAnteriores()
        ejecuta(Central, "delete from contratos; delete from prendas")
        ejecuta(Central, Contrato, 9001, "CURP9001", "T01", 1, Fecha, "viejo", Fecha, 1, 1, 1)
        ejecuta(Central, Contrato, 9002, "CURP9002", "OTRA", 1, Fecha, "otro", Fecha, 1, 1, 1)
        Const anterior As String = "insert into prendas values (@p0, 1, 'PLATA', 1, 10, 'Cadena', 'EMPEÑADA', 10, @p1, @p2)"
        ejecuta(Central, anterior, 8, Fecha, "T01")
        ejecuta(Central, anterior, 9, Fecha, "OTRA")
    End Sub

    ' Corre el programa con la sucursal dada y devuelve su código de salida
    Private Function sincroniza(sucursal As String) As Integer
        SaveSetting("Prendario", "Keys", "Sucursal", sucursal)
        ' CodeBase is a URI, so LocalPath turns it into a file path, quoted in case it holds
        ' spaces.
        Dim inicio As New ProcessStartInfo("mono", """" & New Uri(GetType(Form1).Assembly.CodeBase).LocalPath & """") With {.UseShellExecute = False}
        Using programa = Process.Start(inicio)
            ' A run longer than 60 seconds fails here before ExitCode is read.
            Assert.True(programa.WaitForExit(60000))
            Return programa.ExitCode
        End Using
    End Function

    Private Sub ejecuta(conexion As String, sql As String, ParamArray valores() As Object)
        Using cnn As New NpgsqlConnection(conexion), cmd As New NpgsqlCommand(sql, cnn)
            For i = 0 To valores.Length - 1
                ' Values bind by position as p0, p1 and so on; with no values the sql runs without
                ' parameters, which lets one call carry several statements.
                cmd.Parameters.AddWithValue("p" & i, valores(i))
            Next
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function consulta(conexion As String, sql As String) As List(Of String)
        Dim filas As New List(Of String)
        Using cnn As New NpgsqlConnection(conexion), cmd As New NpgsqlCommand(sql, cnn)
            cnn.Open()
            Using lector = cmd.ExecuteReader()
                While lector.Read()
                    Dim valores(lector.FieldCount - 1) As Object
                    lector.GetValues(valores)
                    ' String.Join writes DBNull as an empty string and booleans as True or False,
                    ' giving rows such as 2001|T01.
                    filas.Add(String.Join("|", valores))
                End While
            End Using
        End Using
        Return filas
    End Function

End Class
