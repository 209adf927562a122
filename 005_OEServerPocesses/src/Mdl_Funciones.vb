Imports System.Data.Odbc

''' <summary>
''' Base de datos, log, configuracion y programas del servicio.
''' </summary>
Module Mdl_Funciones

    Public Function AbrirBBDD(ByVal TipoAcceso As String, ByVal bIs64BitProcess As Boolean) As Boolean
        ' Closes any previous connection first, so repeated calls never hold two connections. The
        ' function returns True only when a connection object came back.
        CerrarBBDD()
        Try
            odbcMySQL = New OdbcConnection().OpenDatabase("", "", "rallalin_allsports", 4, TipoAcceso, bIs64BitProcess)
            Return odbcMySQL IsNot Nothing
        Catch ex As Exception
            WriteLog("AbrirBBDD, ERR: " & ex.ToString)
            Return False
        End Try
    End Function

    Public Sub CerrarBBDD()
        Try
            ' Errors are swallowed. If no connection was ever opened, the call does nothing and
            ' odbcMySQL stays Nothing.
            odbcMySQL.Close()
            odbcMySQL = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Function GetFechaHoy_yyyy_mm_dd_hh_mm_ss() As String
        ' Returns UTC time in ISO 8601 form with a literal T separator and a trailing Z.
        Return My.Computer.Clock.GmtTime.ToString("yyyy-MM-ddTHH:mm:ss") & "Z"
    End Function

    ''' <summary>
    ''' c:\drasara\log\yyyyMMdd\OE_Server_Processes.log; crea la carpeta del dia.
    ''' </summary>
    Function GetnbFicheroLog() As String
        ' The folder is named by the local date, while log lines carry UTC stamps. Near midnight,
        ' a line's stamp can therefore fall on a different day than its folder.
        Dim sDir As String = "c:\drasara\log\" & My.Computer.Clock.LocalTime.ToString("yyyyMMdd")
        Try
            ' Failure here is ignored; WriteLog later swallows its own error if the folder is
            ' missing.
            My.Computer.FileSystem.CreateDirectory(RutaLocal(sDir))
        Catch ex As Exception
        End Try
        Return sDir & "\OE_Server_Processes.log"
    End Function

    Public Sub WriteLog(ByVal Texto As String)
        Try
            ' Fixed file number 10 is opened, written and closed on every call, so no handle stays
            ' open between lines.
            FileOpen(10, RutaLocal(FicheroLog), OpenMode.Append)
            PrintLine(10, GetFechaHoy_yyyy_mm_dd_hh_mm_ss() + ": " + Texto)
            FileClose(10)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True la primera vez de cada dia (el log del dia aun no existe).
    ''' </summary>
    Public Function ComprobarSiCambioDeLog() As Boolean
        Try
            Dim nbFichLog As String = GetnbFicheroLog()
            ' FicheroLog is updated on every call, even when today's file already exists, so later
            ' WriteLog calls follow the day change.
            FicheroLog = nbFichLog
            If Not My.Computer.FileSystem.FileExists(RutaLocal(nbFichLog)) Then
                ' This first write creates today's file, so later calls on the same day return
                ' False.
                WriteLog("**********  " & My.Computer.Name & "  *************   Version = " & Version)
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Borra los ficheros de mas de iDiasADejar dias de las carpetas de sDirectorioABorrar, y las
    ''' carpetas que quedan vacias.
    ''' </summary>
    Public Sub BorrarRecorriendoDirectorios(ByVal sDirectorioABorrar As String, ByVal iDiasADejar As Short)
        ' The limit is local midnight minus iDiasADejar days. The comparison is strict on dates:
        ' with 7, a file written 8 days ago is deleted, and one written exactly 7 days ago is
        ' kept.
        Dim dtLimite As Date = My.Computer.Clock.LocalTime.Date.AddDays(-iDiasADejar)
        Try
            ' Only subfolders are cleaned. Files directly inside sDirectorioABorrar, and that
            ' folder itself, are never removed.
            For Each nbDirectorio As String In IO.Directory.GetDirectories(RutaLocal(sDirectorioABorrar))
                ' Recursing before the file pass removes empty descendants first, so a whole chain
                ' of emptied folders collapses in one call.
                BorrarRecorriendoDirectorios(nbDirectorio, iDiasADejar)
                For Each nbFich As String In IO.Directory.GetFiles(nbDirectorio)
                    If IO.File.GetLastWriteTime(nbFich).Date < dtLimite Then IO.File.Delete(nbFich)
                Next
                If IO.Directory.GetFileSystemEntries(nbDirectorio).Length = 0 Then IO.Directory.Delete(nbDirectorio)
            Next
        Catch ex As Exception
            ' One failure stops the remaining folders at this level and is only logged. Deeper
            ' calls catch their own errors.
            WriteLog("BorrarRecorriendoDirectorios, ERR: " & ex.ToString)
        End Try
    End Sub

    ' UPDATE y, si no casa ninguna fila, INSERT en Seguridad.
    Private Sub GrabarSeguridad(ByVal sFinCopia As String, ByVal sInicioCopia As String)
        Try
            ' FinCopia acts as the row key and is matched case-insensitively.
            Dim cmd As New OdbcCommand("UPDATE Seguridad SET InicioCopia = ? WHERE UCASE(FinCopia) = ?", odbcMySQL)
            cmd.Parameters.AddWithValue("@InicioCopia", sInicioCopia)
            cmd.Parameters.AddWithValue("@FinCopia", UCase(sFinCopia))
            ' Zero affected rows leads to an insert. The insert stores sFinCopia with its original
            ' casing.
            If cmd.ExecuteNonQuery = 0 Then
                cmd = New OdbcCommand("INSERT INTO Seguridad (InicioCopia, FinCopia) VALUES (?, ?)", odbcMySQL)
                cmd.Parameters.AddWithValue("@InicioCopia", sInicioCopia)
                cmd.Parameters.AddWithValue("@FinCopia", sFinCopia)
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            WriteLog("Seguridad " & sFinCopia & ", ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Latido del servicio: fila miNb (PRS-MAQUINA) con la hora UTC.
    ''' </summary>
    Public Sub ActualizarActividad(ByVal miNb As String)
        GrabarSeguridad(miNb, GetFechaHoy_yyyy_mm_dd_hh_mm_ss())
    End Sub

    ''' <summary>
    ''' Version del servicio, fila PRS-VERSION-MAQUINA.
    ''' </summary>
    Public Sub GrabarVersionProgrma(ByVal odbcMysqlTmp As OdbcConnection)
        GrabarSeguridad("PRS-VERSION-" & UCase(My.Computer.Name), Version)
    End Sub

    ''' <summary>
    ''' Parametros OE_SERVER_PROCESSES_PARAM de ServidorMySql (GENERIC y esta maquina): carpetas,
    ''' descarga y un PROCESO por programa que arrancar. False si no se pueden leer o no hay.
    ''' </summary>
    Function LeerConfiguracionBaseDeDatos2() As Boolean
        Dim dt As New DataTable
        Try
            ' Returns both the GENERIC rows and this machine's rows; the placeholder is bound to
            ' the upper-cased machine name. The columns user, option and port are reused as name,
            ' value and arguments.
            Dim da As New OdbcDataAdapter("SELECT `user` as paramName, `option` as paramValue, IFNULL(`port`, '') as commandLineParam FROM ServidorMySql WHERE UCASE(`host`) IN ('GENERIC', ?) AND `password` = 'OE_SERVER_PROCESSES_PARAM'", odbcMySQL)
            da.SelectCommand.Parameters.AddWithValue("@host", UCase(My.Computer.Name))
            da.Fill(dt)
        Catch ex As Exception
            WriteLog("LeerConfiguracionBaseDeDatos2, ERR: " & ex.ToString)
            Return False
        End Try
        ' The list is cleared only after a successful read, so a failed query keeps the previous
        ' program list.
        lstProgramas.Clear()
        For Each dr As DataRow In dt.Rows
            Dim sValor As String = Trim(dr("paramValue"))
            ' Unknown names are ignored. For a single-valued setting, the last row read wins, and
            ' the query fixes no order between GENERIC and machine rows.
            Select Case UCase(Trim(dr("paramName")))
                Case "DIR_CONFIG" : strParam.dir_config = sValor
                Case "DIR_PGM_ORIGEN" : strParam.dir_pgm_origen = sValor
                Case "URL_DESCARGA" : strParam.url_descarga = sValor
                Case "MODO_TRABAJO" : strParam.modo_trabajo = sValor
                Case "DIR_PGM_DESTINO" : strParam.dir_pgm_destino = sValor
                ' Each PROCESO row adds an entry, so a repeated row starts that program twice.
                Case "PROCESO" : lstProgramas.Add(New STR_PROCESO With {.Programa = sValor, .Argumentos = Trim(dr("commandLineParam"))})
            End Select
        Next
        ' Returns True whenever any row came back, even if none was a known name.
        Return dt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Copia los ficheros de configuracion de dir_config a C:\Drasara\Config\.
    ''' </summary>
    Sub ActualizarConfiguracion()
        If strParam.dir_config = "" Then Exit Sub
        Try
            My.Computer.FileSystem.CreateDirectory(RutaLocal("C:\Drasara\Config"))
            For Each sFichero As String In IO.Directory.GetFiles(RutaLocal(strParam.dir_config))
                ' Copies only top-level files and overwrites copies that already exist.
                IO.File.Copy(sFichero, RutaLocal("C:\Drasara\Config\" & IO.Path.GetFileName(sFichero)), True)
            Next
        Catch ex As Exception
            WriteLog("ActualizarConfiguracion, ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Actualiza dir_pgm_destino: con modo_trabajo 1 descarga de url_descarga cada programa que
    ''' arranca el servicio, con 2 copia todos los ficheros de dir_pgm_origen.
    ''' </summary>
    Sub ActualizarArchivosFromWebServer()
        If strParam.dir_pgm_destino = "" Then Exit Sub
        Dim lstFicheros As New List(Of String)
        Try
            My.Computer.FileSystem.CreateDirectory(RutaLocal(strParam.dir_pgm_destino))
            ' Any modo_trabajo other than "1" or "2" leaves the list empty, so nothing is updated.
            Select Case Trim(strParam.modo_trabajo)
                Case "1" : lstFicheros.AddRange(lstProgramas.Select(Function(p) p.Programa))
                Case "2" : lstFicheros.AddRange(IO.Directory.GetFiles(RutaLocal(strParam.dir_pgm_origen)).Select(Function(f) IO.Path.GetFileName(f)))
            End Select
        Catch ex As Exception
            WriteLog("ActualizarArchivosFromWebServer, ERR: " & ex.ToString)
        End Try
        For Each sFichero As String In lstFicheros
            ' Paths and URLs are built by plain concatenation, so dir_pgm_destino, dir_pgm_origen
            ' and url_descarga need a trailing separator.
            Dim sDestino As String = RutaLocal(strParam.dir_pgm_destino & sFichero)
            ' Each file has its own error handling, so one failed download or copy is logged and
            ' the remaining files still run.
            Try
                If Trim(strParam.modo_trabajo) = "1" Then
                    Using wc As New Net.WebClient
                        wc.DownloadFile(strParam.url_descarga & sFichero, sDestino)
                    End Using
                Else
                    IO.File.Copy(RutaLocal(strParam.dir_pgm_origen & sFichero), sDestino, True)
                End If
                WriteLog("ActualizarArchivosFromWebServer, actualizado " & sFichero)
            Catch ex As Exception
                WriteLog("ActualizarArchivosFromWebServer, " & sFichero & ", ERR: " & ex.ToString)
            End Try
        Next
    End Sub

    ' Arranca un programa de dir_pgm_destino y lo guarda para MatarProcesos.
    Private Sub ArrancarPrograma(ByVal sPrograma As String, ByVal sArgumentos As String)
        Try
            Dim psi As New ProcessStartInfo(IO.Path.GetFullPath(RutaLocal(strParam.dir_pgm_destino & sPrograma)), sArgumentos)
            ' With shell execution off, the executable is started directly with sArgumentos.
            psi.UseShellExecute = False
            ' The started process is kept so that MatarProcesos can stop it later.
            lstProcesosArrancados.Add(Process.Start(psi))
            WriteLog("Arrancado " & sPrograma & " " & sArgumentos)
        Catch ex As Exception
            WriteLog("Arrancar " & sPrograma & ", ERR: " & ex.ToString)
        End Try
    End Sub

    Sub ArrancarProcesos()
        For Each strPrograma As STR_PROCESO In lstProgramas
            ArrancarPrograma(strPrograma.Programa, strPrograma.Argumentos)
        Next
    End Sub

    Sub MatarProcesos()
        For Each p As Process In lstProcesosArrancados
            Try
                ' Processes that already exited are skipped. Errors are logged per process, so one
                ' failure does not stop the others.
                If Not p.HasExited Then p.Kill()
            Catch ex As Exception
                WriteLog("MatarProcesos, ERR: " & ex.ToString)
            End Try
        Next
        ' The list is emptied even when some kills failed.
        lstProcesosArrancados.Clear()
    End Sub

    ''' <summary>
    ''' Ordenes PROCESS_STARTER_ORDER_START de esta maquina en ServidorMySql: arranca el programa
    ''' que nombran (database) y borra la orden.
    ''' </summary>
    Sub LeerOrdenesBasedatos()
        Dim dt As New DataTable
        Try
            Dim da As New OdbcDataAdapter("SELECT `database` as Programa, IFNULL(`port`, '') as commandLineParam FROM ServidorMySql WHERE UCASE(`host`) = ? AND `password` = 'PROCESS_STARTER_ORDER_START'", odbcMySQL)
            da.SelectCommand.Parameters.AddWithValue("@host", UCase(My.Computer.Name))
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                ArrancarPrograma(Trim(dr("Programa")), Trim(dr("commandLineParam")))
            Next
            ' The delete runs after every launch attempt. It removes all of this machine's orders,
            ' including any that failed to start. If the select throws, nothing is deleted and the
            ' orders remain for the next call.
            Dim cmd As New OdbcCommand("DELETE FROM ServidorMySql WHERE UCASE(`host`) = ? AND `password` = 'PROCESS_STARTER_ORDER_START'", odbcMySQL)
            cmd.Parameters.AddWithValue("@host", UCase(My.Computer.Name))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("LeerOrdenesBasedatos, ERR: " & ex.ToString)
        End Try
    End Sub

End Module
