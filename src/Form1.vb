Imports Npgsql
Imports System.Text

Public Class Form1

    ''' <summary>
    ''' Checks that the central server answers HTTP within 10 seconds, using the host from the
    ''' ServerPrendario registry key, the same one DriverPrendario uses. GetResponse throws on a
    ''' failed connection or an error status, so True means a successful response came back; any
    ''' failure is shown in a message box and gives False.
    ''' </summary>
    Public Function compruebaConexion() As Boolean
        Dim wrq As Net.WebRequest
        Dim wrp As Net.WebResponse

        ' Cargando la URI
        Dim uri As New Uri("http://" & GetSetting("Prendario", "Keys", "ServerPrendario", "pawnserver.example"))
        Try
            ' Creamos el WebRequest
            wrq = Net.WebRequest.Create(uri)

            ' Asignamos time out máximo
            wrq.Timeout = 10000

            ' Obtenemos la respuesta
            wrp = wrq.GetResponse

            ' Cerramos la conexión
            wrp.Close()

            ' Dispose
            wrq = Nothing

            ' Conexión OK
            Return True
        Catch e As Exception
            ' Existe un Problema con la conexión
            MsgBox(e.Message)
            ' Dispose
            wrq = Nothing
            Return False
        End Try

    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This turns off the runtime check on control access from other threads. The worker
        ' started below still posts its list updates through Invoke.
        Form.CheckForIllegalCrossThreadCalls = False

        ' The synchronization runs on its own thread so the form can show its progress messages
        ' while the database work is in progress.
        Dim xThread As New System.Threading.Thread(AddressOf Me.sincroniza)
        xThread.Start()
    End Sub


    ''' <summary>
    ''' Reads prendas_group from the local database (Driver) and turns every row into one INSERT ...
    ''' SELECT ... UNION SELECT statement for the central prendas table. Each row is stamped with
    ''' the source server's current_date and the branch name. With columns a,b and rows
    ''' (1,'x'),(2,'y') the result is "insert into prendas(a,b) select 1,'x' union select 2,'y' ".
    ''' UNION merges identical rows, so duplicates are inserted once.
    ''' </summary>
    Private Function getPrendas(sucursal)

        Dim dtb As New DataTable
        ' The branch is embedded as a literal with its apostrophes doubled, so it becomes an
        ' ordinary string column in the result.
        dtb = getTBL("select numero,bolsa,familia as categoria,idcat,prestamo,descripcion,estatus,precio,current_date as fecha, '" & Replace(sucursal, "'", "''") & "' as sucursal from prendas_group", Driver)
        If dtb.Rows.Count = 0 Then Return "" ' sin filas no hay nada que insertar
        Dim stb As StringBuilder = New StringBuilder
        Dim str As String
        stb.Append("insert into prendas(")
        For Each dtc As DataColumn In dtb.Columns
            stb.Append(dtc.ColumnName & ",")
        Next
        stb.Append(")")
        ' The trailing comma before ")" is dropped. The builder is then refilled with the cleaned
        ' header, so the later ",)" replacements only touch row tuples.
        str = stb.ToString().Replace(",)", ")")
        'remove last coma
        stb.Remove(0, stb.Length)
        stb.Append(str)

        stb.Append(" select ")
        For Each drw As DataRow In dtb.Rows
            For Each dtc As DataColumn In dtb.Columns
                ' Values are rendered by column type. Strings are quoted with apostrophes doubled.
                ' DateTime values become ::time when the column is named HORA, otherwise ::date in
                ' yyyy-MM-dd. Anything else is written in its default text form.
                Select Case dtc.DataType.Name.ToUpper
                    Case "STRING"
                        stb.Append("'" & drw.Item(dtc.ColumnName).ToString.Replace("'", "''") & "'")
                    Case "DATETIME"
                        If dtc.ColumnName.ToUpper = "HORA" Then
                            stb.Append("'" & CDate(drw.Item(dtc.ColumnName)).ToString("HH:mm:ss") & "'::time")
                        Else
                            stb.Append("'" & CDate(drw.Item(dtc.ColumnName)).ToString("yyyy-MM-dd") & "'::date")
                        End If
                    Case Else
                        ' A value whose text is empty, such as DBNull, is written as 0.
                        stb.Append(If(drw.Item(dtc.ColumnName).ToString.Length = 0, 0, drw.Item(dtc.ColumnName)))

                End Select
                stb.Append(",")
            Next
            stb.Append(")")
            ' Closing each tuple with ")" and replacing ",)" both removes the last comma and
            ' chains the next row with " union select ".
            stb.Replace(",)", " union select ")
        Next
        ' The "|" marker lets the " union select " left after the final row be removed.
        stb.Append("|")
        stb.Replace("union select |", "")
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the INSERT ... SELECT ... UNION SELECT text for contratos the same way getPrendas
    ''' does, but without adding a branch or date column.
    ''' </summary>
    Private Function getContratos()
        Dim dtb As New DataTable
        dtb = getTBL("select contrato,curp,sucursal,bolsa,fecha,usuario,inicio,vencimiento,tipo_plazo,dia1,dia2 from contratos", Driver)
        If dtb.Rows.Count = 0 Then Return "" ' sin filas no hay nada que insertar
        Dim stb As StringBuilder = New StringBuilder
        Dim str As String
        stb.Append("insert into contratos(")
        For Each dtc As DataColumn In dtb.Columns
            stb.Append(dtc.ColumnName & ",")
        Next
        stb.Append(")")
        str = stb.ToString().Replace(",)", ")")
        'remove last coma
        stb.Remove(0, stb.Length)
        stb.Append(str)

        stb.Append(" select ")
        For Each drw As DataRow In dtb.Rows
            For Each dtc As DataColumn In dtb.Columns
                Select Case dtc.DataType.Name.ToUpper
                    Case "STRING"
                        stb.Append("'" & drw.Item(dtc.ColumnName).ToString.Replace("'", "''") & "'")
                    Case "DATETIME"
                        If dtc.ColumnName.ToUpper = "HORA" Then
                            stb.Append("'" & CDate(drw.Item(dtc.ColumnName)).ToString("HH:mm:ss") & "'::time")
                        Else
                            ' A null date is written as null::date instead of being passed to
                            ' CDate.
                            stb.Append(If(IsDBNull(drw.Item(dtc.ColumnName)), "null::date", "'" & CDate(drw.Item(dtc.ColumnName)).ToString("yyyy-MM-dd") & "'::date"))
                        End If
                    Case Else
                        stb.Append(If(drw.Item(dtc.ColumnName).ToString.Length = 0, 0, drw.Item(dtc.ColumnName)))

                End Select
                stb.Append(",")
            Next
            stb.Append(")")
            stb.Replace(",)", " union select ")
        Next
        stb.Append("|")
        stb.Replace("union select |", "")
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Takes the branch from the registry and runs two phases on one central connection, reopened
    ''' for each phase. Each phase opens a transaction, deletes that branch's rows, inserts freshly
    ''' built rows, commits, and logs the elapsed seconds. Contracts are always synchronized before
    ''' items.
    ''' </summary>
    Private Sub sincroniza()

        Dim sucursal As String
        sucursal = GetSetting("Prendario", "Keys", "Sucursal", "")
        Dim iniText As DateTime
        Dim finTex As DateTime
        Dim cnt As NpgsqlConnection

        Me.Invoke(Sub() Me.ListBox1.Items.Add("Inicio Carga Contratos"))
        iniText = Now
        cnt = New NpgsqlConnection(DriverPrendario)
        cnt.Open()
        Dim trn As NpgsqlTransaction = cnt.BeginTransaction()
        ' The branch is upper-cased with its apostrophes doubled before it is placed in the
        ' delete.
        execCommand("delete from contratos where sucursal = '" & sucursal.ToUpper.Replace("'", "''") & "'", DriverPrendario, cnt)
        execCommand(getContratos, DriverPrendario, cnt)
        trn.Commit()
        cnt.Close()
        finTex = Now
        Dim difSec As Double = DateDiff(Microsoft.VisualBasic.DateInterval.Second, iniText, finTex)
        Me.Invoke(Sub() Me.ListBox1.Items.Add(String.Format("Contratos Guardados en {0} Segundos", difSec)))

        iniText = Now
        cnt.Open()
        trn = cnt.BeginTransaction()
        execCommand(String.Format("delete from prendas where sucursal = '{0}'", sucursal.ToUpper.Replace("'", "''")), DriverPrendario, cnt)
        ' The same upper-cased branch is passed along, so the inserted sucursal matches what the
        ' delete just removed.
        execCommand(getPrendas(sucursal.ToUpper), DriverPrendario, cnt)
        trn.Commit()
        cnt.Close()
        finTex = Now
        difSec = DateDiff(Microsoft.VisualBasic.DateInterval.Second, iniText, finTex)
        Me.Invoke(Sub() Me.ListBox1.Items.Add(String.Format("Prendas Guardadas en {0} Segundos", difSec)))

        ' After both phases the locals are cleared, and the End statement that follows terminates
        ' the whole application once synchronization finishes.
        iniText = Nothing
        cnt = Nothing
        sucursal = Nothing
        finTex = Nothing
        iniText = Now

        End
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows on the connection the caller has already opened. Any
    ''' supplied parameters are added to the command one by one.
    ''' </summary>
    Private Sub execCommand(ByVal query As String, ByVal ConnString As String, ByVal cnn As NpgsqlConnection, Optional ByVal parametes As NpgsqlParameterCollection = Nothing)
        Using cmd As New NpgsqlCommand(query, cnn)
            cmd.CommandType = CommandType.Text
            If Not parametes Is Nothing Then
                For Each nppr As NpgsqlParameter In parametes
                    cmd.Parameters.Add(nppr)
                Next
            End If
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Opens its own connection from the given string, fills a new DataTable with the query result
    ''' and disposes the connection before returning.
    ''' </summary>
    Private Function getTBL(ByVal query As String, ByVal ConnString As String)
        Dim dtb As New DataTable
        Using ncn As NpgsqlConnection = New NpgsqlConnection(ConnString)
            Using nda As NpgsqlDataAdapter = New NpgsqlDataAdapter(query, ncn)
                ncn.Open()
                nda.Fill(dtb)
                ncn.Close()
            End Using
        End Using
        Return dtb
    End Function

    ''' <summary>
    ''' Builds the connection string for the local source database. The host comes from the Server
    ''' registry key, and Timeout is the Npgsql connection timeout in seconds.
    ''' </summary>
    Private Function Driver()
        Dim nBuilder As NpgsqlConnectionStringBuilder = New NpgsqlConnectionStringBuilder
        nBuilder.Host = GetSetting("Prendario", "Keys", "Server", "")
        nBuilder.Password = "YOUR_LOCAL_DB_PASSWORD"
        nBuilder.UserName = "postgres"
        nBuilder.Port = "5432"
        nBuilder.Database = "senet"
        nBuilder.Timeout = 1000

        Return nBuilder.ToString()

    End Function

    ''' <summary>
    ''' Builds the connection string for the central destination database. The host comes from the
    ''' ServerPrendario key, the same host compruebaConexion probes.
    ''' </summary>
    Private Function DriverPrendario()
        Dim nBuilder As NpgsqlConnectionStringBuilder = New NpgsqlConnectionStringBuilder
        nBuilder.Host = GetSetting("Prendario", "Keys", "ServerPrendario", "pawnserver.example")
        nBuilder.Password = "YOUR_SERVER_DB_PASSWORD"
        nBuilder.UserName = "sync_user"
        nBuilder.Port = "5432"
        nBuilder.Database = "central_db"
        nBuilder.Timeout = 1000

        Return nBuilder.ToString()

    End Function

    Private Sub sincronizaPrendas()

    End Sub


End Class
