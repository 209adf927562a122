''' <summary>
''' Shared helpers for opening and closing two independent ODBC connections, building UTC or local
''' timestamps, writing a daily log, creating directory chains, purging old files, and recording
''' mail, activity and program version. These helpers share module-wide variables. GetnbFicheroLog
''' stores today's local date in sFechaHoy and creates that day's log folder, and
''' ComprobarSiCambioDeLog points FicheroLog at the day's file. WriteLog and GuardarCorreoEnFichero
''' write under those paths, so the log check must run before either is used. Mail is never sent or
''' inserted here: GuardarComoCorreo turns it into an INSERT statement that GuardarCorreoEnFichero
''' appends to a per-minute text file, while ActualizarActividad and GrabarVersionProgrma upsert
''' into Seguridad by trying an UPDATE and inserting only when no row changed.
''' </summary>
Module Mdl_Funciones_Comunes

    ''' <summary>
    ''' Returns the machine name, or an empty string if reading it throws.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String
        Dim nbMaquina As String
        Try
            nbMaquina = My.Computer.Name
        Catch ex As Exception
            nbMaquina = ""
        End Try
        Leer_Nombre_Maquina = nbMaquina
    End Function

    ''' <summary>
    ''' Replaces the main connection in odbcMySql with a fresh one and returns True only when
    ''' OpenDatabase handed back a non-Nothing connection; exceptions are logged at level 0 and give
    ''' False.
    ''' </summary>
    Public Function AbrirBBDD(ByVal TipoAcceso As String, ByVal bIs64BitProcess As Boolean) As Boolean
        Dim Resultado As Boolean = False

        Try
            ' Closing when odbcMySql is still Nothing throws, and the empty Catch absorbs it, so
            ' the first call works without a prior open.
            odbcMySql.Close()
            odbcMySql = Nothing
        Catch ex As Exception
        End Try

        Try
            bdODBC = New ODBCconnection()
            odbcMySql = bdODBC.OpenDatabase("", "", "rallalin_allsports", 4, TipoAcceso, bIs64BitProcess)
            ' Only the returned connection is kept; the helper object that opened it is dropped
            ' straight away.
            bdODBC = Nothing
            If (IsNothing(odbcMySql)) Then
                Resultado = False
            Else
                Resultado = True
            End If
        Catch ex As Exception
            Resultado = False
            WriteLog("AbrirBBDD, ERR: " & ex.ToString, 0)
        End Try

        AbrirBBDD = Resultado
    End Function
    ''' <summary>
    ''' Same sequence as AbrirBBDD but on the separate odbcMySqlTH and bdODBCTH pair, so both
    ''' connections can be open at once without one call closing the other.
    ''' </summary>
    Public Function AbrirBBDDTH(ByVal TipoAcceso As String, ByVal bIs64BitProcess As Boolean) As Boolean
        Dim Resultado As Boolean = False

        Try
            odbcMySqlTH.Close()
            odbcMySqlTH = Nothing
        Catch ex As Exception
        End Try

        Try
            bdODBCTH = New ODBCconnection()
            odbcMySqlTH = bdODBCTH.OpenDatabase("", "", "rallalin_allsports", 4, TipoAcceso, bIs64BitProcess)
            bdODBCTH = Nothing
            If (IsNothing(odbcMySqlTH)) Then
                Resultado = False
            Else
                Resultado = True
            End If
        Catch ex As Exception
            Resultado = False
            WriteLog("AbrirBBDDTH, ERR: " & ex.ToString, 0)
        End Try

        AbrirBBDDTH = Resultado
    End Function
    ''' <summary>
    ''' The flag is cleared before Close, so bConexionMySql reads False even when Close throws or
    ''' the connection was already Nothing.
    ''' </summary>
    Public Sub CerrarBBDD()
        Try
            bConexionMySql = False
            odbcMySql.Close()
            odbcMySql = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike CerrarBBDD, no status flag is touched here.
    ''' </summary>
    Public Sub CerrarBBDDTH()
        Try
            odbcMySqlTH.Close()
            odbcMySqlTH = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns a timestamp as yyyy-mm-ddThh:mm:ss with zero-padded parts, so 9:05:03 becomes
    ''' 09:05:03; each part is read from the clock separately.
    ''' </summary>
    Public Function GetFechaHoy_yyyy_mm_dd_hh_mm_ss(ByVal TimeType As String)

        Select Case TimeType
            ' "Z", "U" and "G" all produce UTC with a trailing Z.
            Case "Z", "U"
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = _
             String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day) _
             + "T" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Second) _
             + "Z"
            Case "G"
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = _
             String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day) _
             + "T" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Second) _
             + "Z"
            ' Any other code, including an empty string, gives local time with no zone suffix.
            Case Else
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = _
             String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
             + "-" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) _
             + "T" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) _
             + ":" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        End Select

    End Function

    ''' <summary>
    ''' Builds today's local date as yyyymmdd, stores it in sFechaHoy for GuardarCorreoEnFichero,
    ''' and makes sure the day's folder exists, so each new day gets its own folder and
    ''' OeTransmisor.log.
    ''' </summary>
    Public Function GetnbFicheroLog() As String
        Dim sFechaHoyLocal As String
        Dim nbFicheroLog As String = ""

        sFechaHoyLocal = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
                         + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
                         + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        sFechaHoy = sFechaHoyLocal

        ' The path is given without a drive because CrearDirectoriosNecesarios prefixes the base
        ' disk passed separately.
        nbFicheroLog = "\drasara\log\" & sFechaHoyLocal
        CrearDirectoriosNecesarios("c:", nbFicheroLog)

        nbFicheroLog = "c:\drasara\log\" & sFechaHoyLocal & "\OeTransmisor.log"

        GetnbFicheroLog = nbFicheroLog
    End Function

    ''' <summary>
    ''' Returns True when the day's log file does not exist yet, as on the first run or after the
    ''' date changes, and writes a header line with machine name and Version; FicheroLog is then
    ''' pointed at the day's file.
    ''' </summary>
    Public Function ComprobarSiCambioDeLog() As Boolean

        Dim sFicheroLogTemporal As String
        Dim Resultados As Boolean

        Try
            Resultados = False
            sFicheroLogTemporal = GetnbFicheroLog()
            If My.Computer.FileSystem.FileExists(RutaLocal(sFicheroLogTemporal)) = False Then
                Resultados = True
                WriteLog("**********  " & My.Computer.Name & "  *************   Version = " & Version, 0)
            End If
            FicheroLog = sFicheroLogTemporal
        Catch ex As Exception
            ' If building the path throws, False is returned and FicheroLog keeps its previous
            ' value.
            Resultados = False
            Exit Function
        End Try

        ComprobarSiCambioDeLog = Resultados
        Exit Function

    End Function

    ''' <summary>
    ''' Lower levels are more important: a message is dropped when its level exceeds TraceLevel, so
    ''' level 0 is written whenever TraceLevel is 0 or more.
    ''' </summary>
    Public Sub WriteLog(ByVal Texto As String, ByVal iLevelInfo As Int16)

        Dim Fecha As String

        If iLevelInfo > TraceLevel Then
            Exit Sub
        End If

        ' Log lines are stamped in UTC even though the file and folder names use the local date.
        Fecha = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")

        Try

            ' The file is opened, appended and closed on every call, so it is not held open
            ' between messages; any I/O error is swallowed, so logging never raises to the caller.
            FileOpen(10, RutaLocal(FicheroLog), OpenMode.Append)
            PrintLine(10, Trim(Fecha) + ": " & Texto)
            FileClose(10)
        Catch ex As Exception

        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Creates each level of szDir under sDiscoBase in turn; for "c:" and "\drasara\log\x" the
    ''' split gives "", "drasara", "log", "x", the empty part is skipped, and c:\drasara,
    ''' c:\drasara\log and c:\drasara\log\x are made in that order.
    ''' </summary>
    Public Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)

        Dim i As Int16
        Dim ArrayDirectorios As String()
        Dim sDirectorio As String

        Try
            ArrayDirectorios = Split(szDir, "\")

            ' Mid with Len gives the last character, so a separator is added only when missing; an
            ' empty sDiscoBase makes Mid throw, which the outer Catch logs at level 1.
            If Mid(sDiscoBase, Len(sDiscoBase), 1) <> "\" Then
                sDirectorio = sDiscoBase & "\"
            Else
                sDirectorio = sDiscoBase
            End If

            For i = 0 To ArrayDirectorios.Length - 1
                If Trim(ArrayDirectorios(i)) <> "" Then
                    sDirectorio = sDirectorio & ArrayDirectorios(i)
                    If My.Computer.FileSystem.DirectoryExists(RutaLocal(sDirectorio)) = False Then
                        Try
                            ' A failed creation is ignored, and deeper levels under it then fail
                            ' the same silent way.
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sDirectorio))
                        Catch ex As Exception
                        End Try
                        sDirectorio = sDirectorio & "\"
                    Else
                        sDirectorio = sDirectorio & "\"
                    End If
                End If
            Next

        Catch ex As Exception
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes files whose last-write local date is older than today minus iDiasADejar days, then
    ''' removes subdirectories left with no kept files; the starting directory itself is never
    ''' removed.
    ''' </summary>
    Public Sub BorrarRecorriendoDirectorios(ByVal sDirectorioABorrar As String, ByVal iDiasADejar As Int16)

        Dim sDirectorio As String
        Dim sFichero As String
        Dim dFechaFichero As Date
        Dim Anyo As Integer
        Dim Mes As Integer
        Dim Dia As Integer
        Dim sFechaFichero As String
        Dim iDiasFicheros As Integer
        Dim FechaComparar As Date
        Dim sFechaComparar As String
        Dim sAnyo As String
        Dim sMes As String
        Dim sDia As String

        Anyo = My.Computer.Clock.LocalTime.Year
        Mes = My.Computer.Clock.LocalTime.Month
        Dia = My.Computer.Clock.LocalTime.Day
        ' DateSerial rolls a zero or negative day back into the previous month: day 3 with 7 days
        ' to keep gives day -4, which lands 7 days earlier in the month before.
        FechaComparar = DateSerial(Anyo, Mes, Dia - iDiasADejar)
        Anyo = FechaComparar.Year
        Mes = FechaComparar.Month
        Dia = FechaComparar.Day
        ' Fixed-width yyyymmdd strings compare in the same order as the dates, which the string
        ' comparisons below rely on.
        sFechaComparar = String.Format("{0:0000}", Anyo) + _
                          String.Format("{0:00}", Mes) + _
                          String.Format("{0:00}", Dia)

        Try
            ' Every descendant directory is recursed into first, so its subdirectories are cleaned
            ' and possibly removed before its own kept-file count is taken.
            For Each sDirectorio In My.Computer.FileSystem.GetDirectories( _
                            RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories)
                BorrarRecorriendoDirectorios(sDirectorio, iDiasADejar)
                ' Counts files kept in this directory and its subtree; zero means every file was
                ' old enough to delete.
                iDiasFicheros = 0

                For Each sFichero In My.Computer.FileSystem.GetFiles(RutaLocal(sDirectorio), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    dFechaFichero = My.Computer.FileSystem.GetFileInfo(RutaLocal(sFichero)).LastWriteTime
                    sAnyo = String.Format("{0:0000}", dFechaFichero.Year)
                    sMes = String.Format("{0:00}", dFechaFichero.Month)
                    sDia = String.Format("{0:00}", dFechaFichero.Day)
                    sFechaFichero = sAnyo & sMes & sDia

                    ' Only strictly older dates are deleted; a file dated exactly on the cutoff
                    ' day is kept.
                    If sFechaFichero < sFechaComparar Then
                        Try
                            My.Computer.FileSystem.DeleteFile(RutaLocal(sFichero))
                        Catch ex As Exception
                        End Try
                    Else
                        iDiasFicheros = iDiasFicheros + 1
                    End If
                Next

                If iDiasFicheros = 0 Then
                    Try
                        ' ThrowIfDirectoryNonEmpty makes the removal fail if anything is still
                        ' inside, such as an undeletable file, and that failure is swallowed.
                        My.Computer.FileSystem.DeleteDirectory( _
                                    RutaLocal(sDirectorio), Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                    Catch ex As Exception
                    End Try
                End If
            Next

        Catch ex As Exception
        End Try

        ' Second pass over files in the starting directory and everything below it, with the same
        ' cutoff rule.
        Try
            For Each sFichero In My.Computer.FileSystem.GetFiles(RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                dFechaFichero = My.Computer.FileSystem.GetFileInfo(RutaLocal(sFichero)).LastWriteTime
                sAnyo = String.Format("{0:0000}", dFechaFichero.Year)
                sMes = String.Format("{0:00}", dFechaFichero.Month)
                sDia = String.Format("{0:00}", dFechaFichero.Day)
                sFechaFichero = sAnyo & sMes & sDia

                If sFechaFichero < sFechaComparar Then
                    Try
                        My.Computer.FileSystem.DeleteFile(RutaLocal(sFichero))
                    Catch ex As Exception
                    End Try
                Else
                    iDiasFicheros = iDiasFicheros + 1
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Does not execute anything: builds an INSERT into Noticias whose Noticia value is the address
    ''' list, subject and text joined by "####", and passes it to GuardarCorreoEnFichero; nothing
    ''' happens when ListaDireccionesCorreo is blank.
    ''' </summary>
    Public Sub GuardarComoCorreo(ByVal odbcMySqlTmp As System.Data.Odbc.OdbcConnection, ByVal sTema As String, ByVal sTexto As String)

        Dim sConsulta As String
        Dim sTextoCorreo As String

        If Trim(ListaDireccionesCorreo) = "" Then
            Exit Sub
        End If
        sTextoCorreo = ListaDireccionesCorreo & "####" & sTema & "####" & sTexto
        sConsulta = "INSERT INTO Noticias (idSeccion, idCompe, FechaCreacion, Prioridad, Noticia) " _
                    & "VALUES ("
        ' Trim turns the number into the string "50000" for the idSeccion value.
        sConsulta = sConsulta & Trim(50000)
        sConsulta = sConsulta & ", -1"
        ' FechaCreacion is the UTC timestamp with its trailing Z.
        sConsulta = sConsulta + (", '" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z") + "'")

        sConsulta = sConsulta & ", 1"
        ' Backslashes and single quotes are escaped (EscaparSQL), and line breaks written as \r and
        ' \n, so the text stays inside the SQL string literal on one line of the file.
        sConsulta = sConsulta & ", '" & Replace(Replace(ClassThread.EscaparSQL(sTextoCorreo), vbCr, "\r"), vbLf, "\n") & "'"
        sConsulta = sConsulta & ")"

        Call GuardarCorreoEnFichero(sConsulta)

    End Sub

    ''' <summary>
    ''' Upserts the activity row: sets InicioCopia to the current UTC timestamp on the row whose
    ''' FinCopia matches miNb ignoring case, and inserts a new row only if none was updated.
    ''' </summary>
    Public Sub ActualizarActividad(ByVal odbcMySqlTmp As System.Data.Odbc.OdbcConnection, ByVal miNb As String)

        Dim comm As System.Data.Odbc.OdbcCommand
        Dim nActualizados As Integer
        Dim sConsulta As String
        Dim Fecha As String

        Try
            Fecha = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")

            sConsulta = "UPDATE Seguridad SET InicioCopia = ?"
            sConsulta = sConsulta & " WHERE UCASE(FinCopia) = ?"

            comm = New System.Data.Odbc.OdbcCommand(sConsulta, odbcMySqlTmp)
            ' ODBC "?" placeholders are bound by position, so the order of these AddWithValue
            ' calls must follow the order of the placeholders; the names are not used for
            ' matching.
            comm.Parameters.AddWithValue("InicioCopia", Fecha)
            comm.Parameters.AddWithValue("FinCopia", UCase(miNb))

            Try
                nActualizados = comm.ExecuteNonQuery
            Catch ex As Exception
                WriteLog("ActualizarActividad, Update, " & ex.ToString, 0)
                nActualizados = 0
                ' A failing UPDATE returns without trying the INSERT, so an error is never turned
                ' into a new row.
                Exit Sub
            End Try
            comm = Nothing

            If nActualizados = 0 Then
                sConsulta = "INSERT INTO Seguridad (InicioCopia, FinCopia) VALUES (?, ?)"
                comm = New System.Data.Odbc.OdbcCommand(sConsulta, odbcMySqlTmp)
                comm.Parameters.AddWithValue("InicioCopia", Fecha)
                ' The insert keeps miNb in its original case; later updates still find it because
                ' both sides are upper-cased in the WHERE clause.
                comm.Parameters.AddWithValue("FinCopia", miNb)
                Try
                    nActualizados = comm.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog("ActualizarActividad, Insert, " & ex.ToString, 0)
                End Try
                comm = Nothing
            End If

        Catch ex As Exception
            WriteLog("ActualizarActividad, ERR: " & ex.ToString, 0)
        End Try

    End Sub
    ''' <summary>
    ''' Parses "name=value###name=value" text and returns the value of the first entry whose name
    ''' matches nbParam ignoring case, or an empty string if none does.
    ''' </summary>
    Public Function GetCampoResultado(ByVal sParametrosRecord As String, ByVal nbParam As String) As String

        Dim i As Int16
        Dim ArrayParametros As String()
        Dim Contenido As String
        Dim InStrResultado As Int16
        Dim sNb As String
        Dim sValor As String

        Contenido = ""
        ArrayParametros = Split(sParametrosRecord, "###")
        For i = 0 To UBound(ArrayParametros)
            ' Splitting at the first "=" lets a value contain further "=" signs; an entry with
            ' none gets an empty name, so an empty nbParam matches it and returns "".
            InStrResultado = InStr(ArrayParametros(i), "=")
            If InStrResultado <> 0 Then
                ' For the entry "B" = "x" the "=" is at position 5, so the name is "B" with a
                ' trailing space, trimmed and stripped of quotes to B, and the value trims and
                ' strips to x.
                sNb = Trim(Mid(ArrayParametros(i), 1, (InStrResultado - 1)))
                sNb = Replace(sNb, """", "")
                sValor = Trim(Mid(ArrayParametros(i), InStrResultado + 1))
            Else
                sNb = ""
                sValor = ""
            End If
            If UCase(sNb) = UCase(nbParam) Then
                Contenido = Replace(sValor, """", "")
                Exit For
            End If
        Next

        Return Contenido

    End Function

    ''' <summary>
    ''' Appends one statement per line to MAIL_CLI_hh_mm.txt in the day's log folder, so each local
    ''' minute starts a new file; sFechaHoy must already be set by GetnbFicheroLog, or the path
    ''' lacks the date folder.
    ''' </summary>
    Public Sub GuardarCorreoEnFichero(ByVal sCorreo As String)

        Dim nbFichero As String
        Dim FechaHoy As String
        Dim Hora As String

        Hora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
        FechaHoy = Hora + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        nbFichero = DiscoBase + "\Drasara\log\" & sFechaHoy & "\MAIL_CLI_" + FechaHoy + ".txt"

        Try
            ' Locking on the ClassThread type object serialises appends from threads that lock the
            ' same object, so lines from different threads do not interleave.
            SyncLock GetType(ClassThread)
                System.IO.File.AppendAllText(RutaLocal(nbFichero), sCorreo & vbCrLf)
            End SyncLock
        Catch ex As Exception
            WriteLog("GuardarCorreoEnFichero. No se puede salvar el correo en el fichero" & nbFichero & Err.ToString & ", Correo = " & sCorreo, 0)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the search counter has reached its interval, or any RES_CLI_*.txt file
    ''' exists anywhere under the log folder, or any file sits directly in DirectorioOnLineGs; the
    ''' checks run in that order and stop at the first hit.
    ''' </summary>
    Public Function CheckIfNeededOpenDatabase() As Boolean

        Dim Result As Boolean
        Dim n As Integer

        Result = False

        If ContadorBusquedasEnvioRemotos >= IntervaloBusquedaEnviosRemotos Then
            Result = True
        Else
            ' There is no Try here, so a missing directory raises to the caller instead of giving
            ' False.
            n = My.Computer.FileSystem.GetFiles(RutaLocal(DiscoBase & "\Drasara\log\"), FileIO.SearchOption.SearchAllSubDirectories, "RES_CLI_*.txt").Count
            If n <> 0 Then
                Result = True
            Else
                n = My.Computer.FileSystem.GetFiles(RutaLocal(DirectorioOnLineGs), FileIO.SearchOption.SearchTopLevelOnly, "*.*").Count
                If n <> 0 Then
                    Result = True
                End If
            End If

        End If

        CheckIfNeededOpenDatabase = Result

    End Function

    ''' <summary>
    ''' Upserts the row keyed by FinCopia "TRANS-" plus the upper-cased machine name, storing
    ''' Version in InicioCopia; the match here is exact, with no UCASE in the SQL.
    ''' </summary>
    Public Sub GrabarVersionProgrma(ByVal odbcMysqlTmp As System.Data.Odbc.OdbcConnection)

        Dim comm As System.Data.Odbc.OdbcCommand
        Dim FechaHoy As String
        Dim Result As Integer
        Dim NombreMaquina As String
        Dim qUpdate As String
        Dim nbMaquinaUCASE As String
        Dim sConsulta As String

        NombreMaquina = My.Computer.Name
        FechaHoy = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) _
                        + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) _
                        + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

        FechaHoy = FechaHoy + "T" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) _
                        + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) _
                        + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)

        nbMaquinaUCASE = UCase(NombreMaquina)
        qUpdate = "UPDATE Seguridad SET FinCopia = ?, InicioCopia = ?"
        sConsulta = qUpdate & " WHERE  FinCopia = ? "

        comm = New System.Data.Odbc.OdbcCommand(sConsulta, odbcMysqlTmp)
        ' Three positional parameters: the new FinCopia, the new InicioCopia, then the WHERE
        ' value; FinCopia is set to the value it is matched on, so only InicioCopia really
        ' changes.
        comm.Parameters.AddWithValue("FinCopia", "TRANS-" & nbMaquinaUCASE)
        comm.Parameters.AddWithValue("InicioCopia", Version)
        comm.Parameters.AddWithValue("FinCopiaActual", "TRANS-" & nbMaquinaUCASE)

        Try
            Result = comm.ExecuteNonQuery
            ' Only an UPDATE that touched no row leads to the INSERT.
            If Result = 0 Then
                comm = Nothing
                sConsulta = "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES (?, ?)"
                comm = New System.Data.Odbc.OdbcCommand(sConsulta, odbcMysqlTmp)
                comm.Parameters.AddWithValue("FinCopia", "TRANS-" & nbMaquinaUCASE)
                comm.Parameters.AddWithValue("InicioCopia", Version)
                Try
                    Result = comm.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog("GrabarVersionProgrma: Err = " & ex.ToString, 0)
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            WriteLog("GrabarVersionProgrma: Err = " & ex.ToString, 0)
        End Try

        comm = Nothing

    End Sub

    '------------------------------------------------------------------------------------------------------------
    '                   Función para comprobar si la plataforma es docker
    '
    '------------------------------------------------------------------------------------------------------------
    Public Function ComprobarPlataformaEjecucion() As Boolean
        ' The result depends only on whether c:\drasara\config\dockerplatform.txt exists; its
        ' contents are not read, and any error gives False.
        Dim bResultadoComprobacion As Boolean = False

        Try
            If My.Computer.FileSystem.FileExists(RutaLocal("c:\drasara\config\dockerplatform.txt")) = True Then
                bResultadoComprobacion = True
            Else

            End If
        Catch ex As Exception
            bResultadoComprobacion = False
        End Try
        ComprobarPlataformaEjecucion = bResultadoComprobacion

    End Function
    ''' <summary>
    ''' Returns how many running processes have a name equal to sProceso ignoring case, or 0 if
    ''' enumerating processes throws.
    ''' </summary>
    Public Function Comprobar_Proceso_Ejecutandose(ByVal sProceso As String) As Integer
        Dim aProcessList As Process()
        Dim oProcess As Process
        Dim sProcessName As String
        Dim iNumeroOcurrencias As Int16

        Try
            Comprobar_Proceso_Ejecutandose = -1
            iNumeroOcurrencias = 0
            aProcessList = System.Diagnostics.Process.GetProcesses

            For Each oProcess In aProcessList
                If oProcess IsNot Nothing Then
                    ' ProcessName is compared upper-cased so the match does not depend on the case
                    ' passed in.
                    sProcessName = UCase(oProcess.ProcessName)
                    If sProcessName = UCase(sProceso) Or sProcessName = UCase(sProceso) & ".exe" Then
                        iNumeroOcurrencias = iNumeroOcurrencias + 1
                    End If
                End If
            Next
            Comprobar_Proceso_Ejecutandose = iNumeroOcurrencias
        Catch ex As Exception
            Comprobar_Proceso_Ejecutandose = 0
        End Try

    End Function


End Module
