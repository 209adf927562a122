''' <summary>
''' Shared helpers that keep one global ODBC connection in Mdl_Globales.odbcMySQL, write a dated
''' text log under c:\drasara\log, purge old files, convert date strings, and read or write status
''' rows in the Seguridad and Noticias tables. AbrirBBDD must succeed before any routine that builds
''' an OdbcCommand on odbcMySQL. GetnbFicheroLog or ComprobarSiCambioDeLog must have set FicheroLog
''' before WriteLog can reach a file. WriteLog is the common error sink: most routines catch
''' exceptions, log them and carry on, so failures rarely reach the caller. probarsentence
''' reconnects between its query loops by pairing CerrarBBDD with AbrirBBDD.
''' </summary>
Module Mdl_Funciones_Comunes


    Public Function AbrirBBDD(ByVal TipoAcceso As String, ByVal bIs64BitProcess As Boolean) As Boolean
        ' Starts as False so every early failure path reports no connection.
        AbrirBBDD = False

        Try
            ' Drops any connection left from an earlier call before opening a new one; when
            ' odbcMySQL is Nothing or already closed, the exception is swallowed and opening
            ' continues.
            Mdl_Globales.odbcMySQL.Close()
            Mdl_Globales.odbcMySQL = Nothing

        Catch ex As Exception
            ' Se ha producido un error
        End Try

        Try

            ' The ODBCconnection helper only builds the connection; its OpenDatabase result is
            ' kept in the global, and the helper reference is cleared right after.
            Mdl_Globales.bdODBC = New ODBCconnection
            ' TipoAcceso and the 64-bit flag are passed straight through; the callers in this
            ' module use "W" together with bX64.
            Mdl_Globales.odbcMySQL = Mdl_Globales.bdODBC.OpenDatabase("", "", "optaesp_allsports", 4, TipoAcceso, bIs64BitProcess)
            Mdl_Globales.bdODBC = Nothing
            ' A Nothing result from OpenDatabase counts as failure without a log entry, unlike an
            ' exception, which is logged below.
            If IsNothing(Mdl_Globales.odbcMySQL) Then
                AbrirBBDD = False
            Else
                AbrirBBDD = True
            End If

        Catch ex As Exception
            AbrirBBDD = False
            ' The full exception text goes to the log; the caller sees only False.
            WriteLog("AbrirBBDD, ERR: " & ex.ToString)
        End Try

    End Function

    Public Sub CerrarBBDD()
        ' Closes and clears the shared connection; any error, including a call when odbcMySQL is
        ' already Nothing, ends in the empty Catch, so callers can pair it with AbrirBBDD without
        ' checking first.
        Try
            Mdl_Globales.odbcMySQL.Close()
            Mdl_Globales.odbcMySQL = Nothing
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns the current time as text in the form yyyy-mm-ddThh:mm:ss; with no As clause, the
    ''' String comes back typed as Object.
    ''' </summary>
    Function GetFechaHoy_yyyy_mm_dd_hh_mm_ss(ByVal TimeType As String)

        Select Case TimeType
            ' "Z", "U" and "G" all select UTC and append a trailing Z, e.g. 9:05:07 UTC ends in
            ' T09:05:07Z; any other code, including an empty one, gives local time with no zone
            ' suffix.
            Case "Z", "U", "G"
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day) & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Second) & "Z"
            Case Else
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        End Select


    End Function


    ''' <summary>
    ''' Builds today's log path from the local date as c:\drasara\log\yyyymmdd\OE_Imp_Resultados.log
    ''' and creates the dated folder first, so the file can later be opened for append. It also sets
    ''' the global FicheroLogURl to OE_Imp_URLs.log in the same folder, so one call moves both logs
    ''' to the current day.
    ''' </summary>
    Function GetnbFicheroLog() As String
        Dim nbFichLog As String
        Dim FechaYYYYMMDD As String

        GetnbFicheroLog = ""

        ' Zero padding keeps the folder name eight digits long, e.g. month 3 day 7 ends in 0307,
        ' so the dated folders sort in date order.
        FechaYYYYMMDD = (String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day))

        ' Passed without the drive so CrearDirectoriosNecesarios can split it into segments under
        ' the c: base.
        nbFichLog = "\drasara\log\" & FechaYYYYMMDD

        CrearDirectoriosNecesarios("c:", nbFichLog)


        nbFichLog = "c:\drasara\log\" & FechaYYYYMMDD & "\OE_Imp_Resultados.log"

        GetnbFicheroLog = nbFichLog

        FicheroLogURl = "c:\drasara\log\" & FechaYYYYMMDD & "\OE_Imp_URLs.log"

    End Function


    ''' <summary>
    ''' Returns True when today's log file does not exist yet, which is how a change of day is
    ''' detected; once anything is appended to the new file, the following calls return False.
    ''' </summary>
    Public Function ComprobarSiCambioDeLog() As Boolean
        Try
            ComprobarSiCambioDeLog = False
            Dim nbFichLog As String
            nbFichLog = GetnbFicheroLog()
            ' RutaLocal is applied only for the existence check; FicheroLog keeps the unmapped
            ' path, and WriteLog applies RutaLocal again when it opens the file.
            If Not My.Computer.FileSystem.FileExists(RutaLocal(nbFichLog)) Then
                ComprobarSiCambioDeLog = True
                WriteLog("**********  " & My.Computer.Name & "  *************   Version = " & Version)
            End If
            ' FicheroLog is reassigned on every call, not only when the day changes, so WriteLog
            ' follows the current date's path after any call.
            FicheroLog = nbFichLog
        Catch ex As Exception
            ComprobarSiCambioDeLog = False
        End Try


    End Function

    ''' <summary>
    ''' Appends one line to the file named by FicheroLog, prefixed with the UTC timestamp from
    ''' GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z"); Append mode creates the file when it is missing.
    ''' </summary>
    Public Sub WriteLog(ByVal Texto As String)
        Dim FechaLog As String

        FechaLog = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")

        Try
            ' File number 10 is fixed, so the file is closed right after the write; any error,
            ' such as an unset FicheroLog or a locked file, is dropped so logging never throws
            ' into the caller.
            FileOpen(10, RutaLocal(FicheroLog), OpenMode.Append)
            PrintLine(10, Trim(FechaLog) + ": " + Texto)
            FileClose(10)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates each folder level of szDir under sDiscoBase one segment at a time, so a deep path
    ''' can be built even when none of its parents exist.
    ''' </summary>
    Public Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)
        Dim ixaDir() As String
        Dim i As Int16
        Dim sFich As String
        Dim sTemp As String

        Try

            ' Empty segments from leading, trailing or doubled backslashes are skipped below, e.g.
            ' "\drasara\log" splits into "", "drasara" and "log", creating c:\drasara and then
            ' c:\drasara\log.
            ixaDir = Split(szDir, "\")
            ' Guarantees exactly one backslash between the base and the first segment, whether or
            ' not the caller supplied one.
            If Not Mid(sDiscoBase, Len(sDiscoBase), 1) = "\" Then

                sFich = sDiscoBase & "\"
            Else
                sFich = sDiscoBase

            End If
            For i = 0 To ixaDir.Length - 1
                If Not Trim(ixaDir(i)) = "" Then

                    sFich = sFich & ixaDir(i)
                    If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sFich)) Then
                        Try
                            ' A failed create is ignored; the loop still moves on to the next
                            ' segment.
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sFich))
                        Catch ex As Exception

                        End Try

                        ' Both branches append the separator, so the next segment is joined onto
                        ' the full path built so far.
                        sFich = sFich & "\"
                    Else

                        sFich = sFich & "\"

                    End If
                End If
            Next

        Catch ex As Exception
            ' Errors outside the per-folder create are logged rather than thrown.
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString)
        End Try
    End Sub

    ' Borrar 

    Public Sub BorrarRecorriendoDirectorios(ByVal sDirectorioABorrar As String, ByVal iDiasADejar As Int16)

        ' Deletes files whose last-write date is before a cutoff iDiasADejar days before today, in
        ' sDirectorioABorrar and every folder under it, and removes subfolders in which no kept
        ' file was counted. dbIni holds the cutoff as yyyymmdd text; a file written on the cutoff
        ' day itself is kept.
        Dim dbIni As String
        Dim anioCompara As Integer
        Dim mesCompara As Integer
        Dim diaCompara As Integer
        Dim testFecha_mod As Date
        Dim FechaFicheroMod As String
        Dim direcSubfichero As IEnumerable(Of String)
        Dim nbDirectorio As String
        Dim Sfich As IEnumerable(Of String)
        Dim nbFich As String
        Dim dirPath As String
        Dim salvar As Integer
        Dim nbfichAComparar As String
        Dim testFecha As Date
        Dim anio As String
        Dim Mes As String
        Dim Dia As String

        ' The names do not match the values: year, month and day are read into diaCompara,
        ' mesCompara and anioCompara, and DateSerial receives them in year, month, day order.
        diaCompara = My.Computer.Clock.LocalTime.Year
        mesCompara = My.Computer.Clock.LocalTime.Month
        anioCompara = My.Computer.Clock.LocalTime.Day
        ' DateSerial rolls a day at or below zero back into earlier months, e.g. day 3 minus 7
        ' days gives day -4, which becomes day 26 when the previous month has 30 days.
        testFecha = DateSerial(diaCompara, mesCompara, anioCompara - iDiasADejar)

        anioCompara = testFecha.Year
        mesCompara = testFecha.Month
        diaCompara = testFecha.Day
        ' Both sides of the comparison are fixed-width yyyymmdd strings, so the plain string
        ' comparison below orders them the same way as the dates.
        dbIni = String.Format("{0:0000}", anioCompara) & String.Format("{0:00}", mesCompara) & String.Format("{0:00}", diaCompara)

        Try
            ' SearchAllSubDirectories returns every nested folder, and each one is also passed to
            ' the recursive call, so deeper folders are processed more than once; items already
            ' removed just make later attempts fail inside their Try blocks.
            direcSubfichero = My.Computer.FileSystem.GetDirectories(RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories)
            For Each nbDirectorio In direcSubfichero
                BorrarRecorriendoDirectorios(nbDirectorio, iDiasADejar)
                salvar = 0
                ' This file scan also covers all nested levels, so salvar counts any kept file
                ' anywhere beneath nbDirectorio.
                For Each nbFich In My.Computer.FileSystem.GetFiles(RutaLocal(nbDirectorio), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    testFecha_mod = My.Computer.FileSystem.GetFileInfo(RutaLocal(nbFich)).LastWriteTime
                    anio = String.Format("{0:0000}", testFecha_mod.Year)
                    Mes = String.Format("{0:00}", testFecha_mod.Month)
                    Dia = String.Format("{0:00}", testFecha_mod.Day)
                    FechaFicheroMod = anio & Mes & Dia
                    ' Files older than the cutoff are deleted; a failed delete, such as on a
                    ' locked file, is ignored, and that file is not counted as kept.
                    If FechaFicheroMod < dbIni Then
                        Try
                            My.Computer.FileSystem.DeleteFile(RutaLocal(nbFich))
                        Catch ex As Exception
                        End Try
                    Else
                        salvar += 1
                    End If
                Next nbFich

                ' Removal is tried only when no kept file was counted; ThrowIfDirectoryNonEmpty
                ' plus the empty Catch leaves in place a folder that still holds undeleted files
                ' or subfolders.
                If salvar = 0 Then


                    Try
                        My.Computer.FileSystem.DeleteDirectory(RutaLocal(nbDirectorio), FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                    Catch ex As Exception
                    End Try

                End If

            Next nbDirectorio

        Catch ex As Exception
        End Try

        'Trabajamos con los ficheros del directorio que nos han pasado
        Try
            ' The starting folder itself is never removed; only its old files are, found here
            ' across all levels again.
            For Each nbFich In My.Computer.FileSystem.GetFiles(RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                testFecha_mod = My.Computer.FileSystem.GetFileInfo(RutaLocal(nbFich)).LastWriteTime
                anio = String.Format("{0:0000}", testFecha_mod.Year)
                Mes = String.Format("{0:00}", testFecha_mod.Month)
                Dia = String.Format("{0:00}", testFecha_mod.Day)
                FechaFicheroMod = anio & Mes & Dia
                If FechaFicheroMod < dbIni Then
                    Try
                        My.Computer.FileSystem.DeleteFile(RutaLocal(nbFich))
                    Catch ex As Exception
                    End Try
                Else

                    salvar += 1

                End If
            Next nbFich

        Catch ex As Exception
        End Try
    End Sub

    ' GuardarCorre

    Public Sub GuardarComoCorreo(ByVal sTema As String, ByVal sTexto As String, ByVal TipoCorreo As Integer)

        ' Queues a mail message as a row in Noticias instead of sending it: the Noticia column
        ' carries the recipients, subject and body joined by #### separators, followed by the
        ' local time. TipoCorreo 0 maps to section 50000, and any other value is used directly as
        ' idSeccion.
        Dim sSql As String
        Dim iError As Integer
        Dim IdSeccionCorreos As Integer
        Dim CorreosTo As String
        Dim i As Integer

        Dim odbcMysqlCor As Odbc.OdbcCommand

        If TipoCorreo = 0 Then
            IdSeccionCorreos = 50000
        Else
            IdSeccionCorreos = TipoCorreo
        End If

        CorreosTo = ""

        ' Only when iModoTrabajo is 2 are the strCorreosTo entries used, joined with commas and no
        ' leading comma, e.g. two entries give "a,b"; every other mode sends to one fixed
        ' recipient.
        If iModoTrabajo = 2 Then
            CorreosTo = ""
            For i = 0 To UBound(strCorreosTo)
                If CorreosTo = "" Then
                    CorreosTo = CorreosTo & strCorreosTo(i).Add
                Else

                    CorreosTo = CorreosTo & "," & strCorreosTo(i).Add
                End If
            Next
        Else
            CorreosTo = "avisos@correo.example"
        End If

        ' The resulting layout is recipients####subject####body, with the recipients always first.
        sTexto = CorreosTo & "####" & sTema & "####" & sTexto

        Try
            ' Two line breaks and the local clock time are appended to the body.
            sTexto = sTexto & vbCrLf & vbCrLf & My.Computer.Clock.LocalTime.ToString
        Catch ex As Exception
        End Try

        sSql = "INSERT INTO Noticias ("
        sSql = sSql & "idSeccion"
        sSql = sSql & ",Noticia"
        sSql = sSql & ",idCompe"
        sSql = sSql & ",FechaCreacion"
        sSql = sSql & ",Prioridad"
        sSql = sSql & ") VALUES ("
        ' idSeccion is written into the SQL text as a number, while Noticia and FechaCreacion go
        ' through ? placeholders; ODBC binds those by position, so the AddWithValue order below
        ' must follow the placeholder order, and the @ names are not used for matching.
        sSql = sSql & Trim(CStr(IdSeccionCorreos))
        sSql = sSql & ",?"
        ' idCompe -1 and Prioridad 1 are the same for every queued message.
        sSql = sSql & ",-1"
        sSql = sSql & ",?"
        sSql = sSql & ",1"
        sSql = sSql & ")"

        Try
            ' Uses the global odbcMySQL, so AbrirBBDD must have succeeded first; otherwise the
            ' resulting error is only logged.
            odbcMysqlCor = New Odbc.OdbcCommand(sSql, odbcMySQL)
            odbcMysqlCor.Parameters.AddWithValue("@Noticia", sTexto)
            ' FechaCreacion is the UTC time with a trailing Z.
            odbcMysqlCor.Parameters.AddWithValue("@FechaCreacion", CStr(GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")))
            iError = odbcMysqlCor.ExecuteNonQuery
            odbcMysqlCor = Nothing

        Catch ex As Exception
            ' The log entry includes the full SQL text; the caller gets no sign of the failure.
            WriteLog("GuardarComoCorreo, sql = " & sSql & ". ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Looks in Seguridad for a stop request for this machine, stored as PARAR-IMP-RES- or
    ''' PARAR-INAC-IMP-RES- followed by the computer name. When the command reports a count above
    ''' zero, the function returns True, relabels those rows PARADO-IMP-RES- plus the name, then
    ''' deletes rows still holding either stop value; every error is swallowed and leaves the result
    ''' as it stood.
    ''' </summary>
    Function ComprobarSiParar() As Boolean
        Dim sSql As String
        Dim iError As Integer
        Dim odbcMysqlCor As Odbc.OdbcCommand
        Dim sfecha As String
        Dim fechaUTC As String
        Dim sMquina As String
        Dim sMquinaIna As String

        fechaUTC = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)
        sfecha = fechaUTC & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)

        sMquina = "PARAR-IMP-RES-" & My.Computer.Name
        sMquinaIna = "PARAR-INAC-IMP-RES-" & My.Computer.Name

        ComprobarSiParar = False

        Try
            sSql = "SELECT * FROM Seguridad WHERE FinCopia = ? OR FinCopia = ?"
            Try
                odbcMysqlCor = New Odbc.OdbcCommand(sSql, odbcMySQL)
                odbcMysqlCor.Parameters.AddWithValue("@FinCopia1", sMquina)
                odbcMysqlCor.Parameters.AddWithValue("@FinCopia2", sMquinaIna)
                iError = odbcMysqlCor.ExecuteNonQuery
                odbcMysqlCor = Nothing

                If iError > 0 Then
                    ComprobarSiParar = True
                    ' The UPDATE runs before the DELETE, so matching rows are first relabelled as
                    ' stopped; the DELETE then clears any row that still carries a stop value.
                    sSql = "UPDATE Seguridad SET FinCopia = ? WHERE FinCopia = ? OR FinCopia = ?"
                    Try
                        odbcMysqlCor = New Odbc.OdbcCommand(sSql, odbcMySQL)
                        odbcMysqlCor.Parameters.AddWithValue("@Parado", "PARADO-IMP-RES-" & My.Computer.Name)
                        odbcMysqlCor.Parameters.AddWithValue("@FinCopia1", sMquina)
                        odbcMysqlCor.Parameters.AddWithValue("@FinCopia2", sMquinaIna)
                        iError = odbcMysqlCor.ExecuteNonQuery
                        odbcMysqlCor = Nothing
                        Try
                            sSql = "DELETE FROM Seguridad WHERE FinCopia = ? OR FinCopia = ?"
                            odbcMysqlCor = New Odbc.OdbcCommand(sSql, odbcMySQL)
                            odbcMysqlCor.Parameters.AddWithValue("@FinCopia1", sMquina)
                            odbcMysqlCor.Parameters.AddWithValue("@FinCopia2", sMquinaIna)
                            iError = odbcMysqlCor.ExecuteNonQuery
                            odbcMysqlCor = Nothing
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception

                    End Try
                Else
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Parses szTime with CDate, which follows the current culture, converts it to UTC and returns
    ''' yyyy-mm-ddThh:mm:ss with no zone suffix. ToUniversalTime treats a value without zone
    ''' information as local time, and text that CDate cannot parse throws out of this function,
    ''' since there is no Try.
    ''' </summary>
    Public Function GetFechaUTC(ByVal szTime As String) As String
        Dim Dia As Int16
        Dim MES As Int16
        Dim Anio As Int16
        Dim Hora As Int16
        Dim minut As Int16
        Dim seg As Int16
        Dim fechayyymmdd As String
        Dim fechahhmmss As String

        Dim fechaDDmmyyyy As Date

        fechaDDmmyyyy = CDate(szTime)

        Anio = fechaDDmmyyyy.ToUniversalTime.Year
        MES = fechaDDmmyyyy.ToUniversalTime.Month
        Dia = fechaDDmmyyyy.ToUniversalTime.Day

        Hora = fechaDDmmyyyy.ToUniversalTime.Hour
        minut = fechaDDmmyyyy.ToUniversalTime.Minute
        seg = fechaDDmmyyyy.ToUniversalTime.Second
        fechayyymmdd = String.Format("{0:0000}", Anio) & "-" & String.Format("{0:00}", MES) & "-" & String.Format("{0:00}", Dia)

        fechahhmmss = fechayyymmdd & "T" & String.Format("{0:00}", Hora) & ":" & String.Format("{0:00}", minut) & ":" & String.Format("{0:00}", seg)

        Return fechahhmmss

    End Function

    ''' <summary>
    ''' Accepts a string only if IsDate parses it and its year is from 1900 to 2050 inclusive, e.g.
    ''' a year of 1899 or 2051 returns False.
    ''' </summary>
    Public Function FechaValida(ByVal sFecha As String) As Boolean

        Dim sAnio As String
        FechaValida = True
        If Not IsDate(sFecha) Then
            FechaValida = False
        Else
            sAnio = Year(CDate(sFecha))

            If CInt(sAnio) < 1900 Or CInt(sAnio) > 2050 Then
                FechaValida = False
            End If

        End If
    End Function


    ''' <summary>
    ''' Converts a date string to local time and returns it through the ByRef arguments as yyyymmdd
    ''' and hhmm, with the seconds dropped, e.g. 9:05 local gives HoraEspanola "0905". ToLocalTime
    ''' treats a value without zone information as UTC, and unparsable text throws from CDate.
    ''' </summary>
    Public Sub FechaEspanola(ByVal FechaUTC As String, ByRef FechaEspanola As String, ByRef HoraEspanola As String)

        Dim Dia As Int16
        Dim MES As Int16
        Dim Anio As Int16
        Dim Hora As Int16
        Dim minut As Int16
        Dim seg As Int16
        Dim fechaDDmmyyyy As Date

        fechaDDmmyyyy = CDate(FechaUTC)

        Anio = fechaDDmmyyyy.ToLocalTime.Year
        MES = fechaDDmmyyyy.ToLocalTime.Month
        Dia = fechaDDmmyyyy.ToLocalTime.Day
        Hora = fechaDDmmyyyy.ToLocalTime.Hour
        minut = fechaDDmmyyyy.ToLocalTime.Minute
        seg = fechaDDmmyyyy.ToLocalTime.Second
        FechaEspanola = String.Format("{0:0000}", Anio) & String.Format("{0:00}", MES) & String.Format("{0:00}", Dia)
        HoraEspanola = String.Format("{0:00}", Hora) & String.Format("{0:00}", minut)

    End Sub

    ''' <summary>
    ''' Records this program's Version for the machine in Seguridad on the given connection: it
    ''' updates the row whose FinCopia is IMP-RES- plus the machine name and inserts that row only
    ''' when the update changed nothing. Parameters bind by position, so each AddWithValue sequence
    ''' must follow its placeholders.
    ''' </summary>
    Public Sub GrabarVersionProgrma(ByVal odbcMysqlTmp As Odbc.OdbcConnection)
        ' Miramos si existe ese servicio con la version que toca en la tabla seguridad

        Dim sNombreMaquina As String

        Dim sSql As String

        Dim odbcMysqlLk As Odbc.OdbcCommand

        Dim iError As Integer

        Dim sMaquina As String

        sNombreMaquina = My.Computer.Name


        Dim FechaModi As String
        Dim FechaGuardar As String
        FechaModi = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)
        FechaGuardar = FechaModi & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)

        ' Upper-casing makes the key identical whatever case My.Computer.Name returns.
        sMaquina = UCase(sNombreMaquina)

        sSql = "UPDATE Seguridad SET FinCopia = ?, InicioCopia = ?"
        sSql = sSql & " WHERE  FinCopia = ?"

        odbcMysqlLk = New Odbc.OdbcCommand(sSql, odbcMysqlTmp)
        odbcMysqlLk.Parameters.AddWithValue("@FinCopia", "IMP-RES-" & sMaquina)
        odbcMysqlLk.Parameters.AddWithValue("@InicioCopia", Version)
        odbcMysqlLk.Parameters.AddWithValue("@FinCopiaWhere", "IMP-RES-" & sMaquina)

        Try
            iError = odbcMysqlLk.ExecuteNonQuery

            ' Zero affected rows triggers the insert, so the pair works as an upsert keyed on
            ' FinCopia.
            If iError = 0 Then
                odbcMysqlLk = Nothing
                sSql = "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES (?,?)"
                odbcMysqlLk = New Odbc.OdbcCommand(sSql, odbcMysqlTmp)
                odbcMysqlLk.Parameters.AddWithValue("@FinCopia", "IMP-RES-" & sMaquina)
                odbcMysqlLk.Parameters.AddWithValue("@InicioCopia", Version)
                Try
                    iError = odbcMysqlLk.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog("GrabarVersionProgrma: Err = " & ex.ToString)
                End Try

            End If

        Catch ex As Exception

            WriteLog("GrabarVersionProgrma: Err = " & ex.ToString)

        End Try
        odbcMysqlLk = Nothing

    End Sub


    ''' <summary>
    ''' Runs the connection test: opens with access "W", records the version, calls
    ''' Mdl_Funciones.EliminarParado with "IMP_RES", then runs the query loops in probarsentence;
    ''' nothing happens when the connection cannot be opened.
    ''' </summary>
    Public Sub pruebabaseDatos()
        bConexionMySql = AbrirBBDD("W", bX64)

        If bConexionMySql Then

            GrabarVersionProgrma(odbcMySQL)

            Mdl_Funciones.EliminarParado(odbcMySQL, "IMP_RES")

            probarsentence()

        End If


    End Sub

    ''' <summary>
    ''' Exercises the shared connection by running fixed Calendario queries 20 times each, logging
    ''' every run and reconnecting between loops.
    ''' </summary>
    Public Sub probarsentence()
        Dim salida As Boolean
        Dim dt As DataTable
        Dim i As Int16

        Dim hora1 As Long

        Dim odbcDataReader As Odbc.OdbcDataAdapter
        Dim sCadena As String = ""
        Dim sSelect As String
        WriteLog("*********** New loop  (1)********************")
        sSelect = "SELECT DISTINCT(codFase) FROM Calendario WHERE idCompe = 30406"
        WriteLog("Testing Select sentence: Un bucle de 20 select, SQL sentence " & sSelect)
        salida = False
        ' A failure inside Fill in this first loop leaves the whole Sub through Exit Sub, so none
        ' of the later loops or reconnections run.
        For i = 1 To 20
            Try
                dt = New DataTable
                Try
                    hora1 = My.Computer.Clock.TickCount
                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()
                Catch ex As Exception
                    WriteLog("Testing Select sentence1: -- EROOR --- Time en select numero " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls. ")
                    WriteLog("Testing Select sentence-1: nº Bucle = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit Sub
                End Try
                odbcDataReader = Nothing

                sCadena = ""
                Dim nu As Object
                ' sCadena is rebuilt on every run, so after the loop it holds only the last
                ' successful run's values, each prefixed by a comma, e.g. values 1 and 4 give
                ' ",1,4".
                For nu = 0 To dt.Rows.Count - 1
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item(0))
                Next

                dt.Dispose()
                dt = Nothing
                ' TickCount counts milliseconds, so the difference from the value taken before
                ' Fill is the run's time, including the string building.
                hora1 = My.Computer.Clock.TickCount - hora1
                WriteLog("Testing Select sentence1: Time en sentence number " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

            Catch ex As Exception
                WriteLog("Testing Select sentence1: nº Loop = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try


        Next


        WriteLog("Testing Select sentence: Fin bucle:" & sCadena)

        '' Probamos con un inserci´pn y varias actualizaciones dentro.
        If salida Then
            ' Reconnects only if the first loop broke out with an error (salida); the later loops
            ' reconnect unconditionally.
            CerrarBBDD()
            bConexionMySql = AbrirBBDD("W", bX64)
        End If
        WriteLog("Testing Select sentence: Un bucle de 20 Updates, Actividad PRB_ODBC")
        For i = 1 To 20
            ' Twenty calls to ActualizarActividad with "PRB_ODBC" exercise writes on the same
            ' connection between the read loops.
            Mdl_Funciones.ActualizarActividad(odbcMySQL, "PRB_ODBC")
        Next
        WriteLog("Testing Select sentence: fin bucle Insert y updates:")


        WriteLog("*********** Nnew loop  (2)********************:")

        sCadena = ""
        sSelect = "SELECT idCal, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado  FROM Calendario WHERE idCompe = 30406 "
        WriteLog("Testing Select sentence type 2: Un bucle de 20 select, SQL sentence " & sSelect)
        salida = False
        For i = 1 To 20
            Try
                dt = New DataTable
                Try
                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()
                Catch ex As Exception
                    WriteLog("Testing Select sentence type 2: ---  ERROR--- Time in select numbrer " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls.")
                    WriteLog("Testing Select sentence type 2: nº Loop = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit For
                End Try
                odbcDataReader = Nothing
                sCadena = ""
                Dim nu As Object
                For nu = 0 To dt.Rows.Count - 1
                    ' Reads nbLoc by column name; a result without that column raises an error,
                    ' which the outer Try catches and which ends this loop.
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item("nbLoc"))
                Next

                WriteLog("Testing Select sentence type 2: Time in select number " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

                dt.Dispose()
                dt = Nothing

            Catch ex As Exception
                WriteLog("Testing Select sentence type 2: nº Loop = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try


        Next


        WriteLog("Testing Select sentence type 2: End loop: " & sCadena)
        'Cerramos y volvemos a conectartnos a la bbdd
        CerrarBBDD()
        ' From here on, each block closes and reopens the connection first, so every later SELECT
        ' loop starts on a fresh connection.
        bConexionMySql = AbrirBBDD("W", bX64)
        salida = False
        sCadena = ""


        WriteLog("*********** New loop  (3)********************:")

        ' Loops 3 to 6 differ only in the Jornada bound and their log labels, and each reads nbVis
        ' from every row.
        sSelect = "SELECT * FROM Calendario WHERE idCompe = 30406 AND CodFase = 4 AND Jornada < 3"
        WriteLog("Testing Select sentence type: Loop of 20 select, SQL sentence " & sSelect)

        For i = 1 To 20
            Try
                dt = New DataTable
                Try

                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()
                Catch ex As Exception
                    WriteLog("Testing Select sentence type 3: Time en select numero " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls. Con error.")
                    WriteLog("Testing Select sentence type 3: nº Bucle = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit For
                End Try

                odbcDataReader = Nothing
                sCadena = ""
                Dim nu As Object
                For nu = 0 To dt.Rows.Count - 1
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item("nbVis"))
                Next

                dt.Dispose()
                dt = Nothing

                WriteLog("Testing Select sentencetyep type 33: Time in select nº " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

            Catch ex As Exception
                WriteLog("Testing Select sentence- type 3: nº loop = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try

        Next

        WriteLog("Testing Select sentence: en loop type 3:" & sCadena)
        'Cerramos y volvemos a conectartnos a la bbdd
        CerrarBBDD()
        bConexionMySql = AbrirBBDD("W", bX64)
        salida = False
        sCadena = ""

        WriteLog("*********** New loop  (4)********************:")

        sSelect = "SELECT * FROM Calendario WHERE idCompe = 30406 AND CodFase = 4 AND Jornada < 4"
        WriteLog("Testing Select sentence type: Loop of 20 select, SQL sentence " & sSelect)

        For i = 1 To 20
            Try
                dt = New DataTable
                Try

                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()
                Catch ex As Exception
                    WriteLog("Testing Select sentence type 4: Time en select numero " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls. Con error.")
                    WriteLog("Testing Select sentence type 4: nº Bucle = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit For
                End Try

                odbcDataReader = Nothing
                sCadena = ""
                Dim nu As Object
                For nu = 0 To dt.Rows.Count - 1
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item("nbVis"))
                Next

                dt.Dispose()
                dt = Nothing

                WriteLog("Testing Select sentencetyep type 4: Time in select nº " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

            Catch ex As Exception
                WriteLog("Testing Select sentence- type 4: nº loop = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try

        Next

        WriteLog("Testing Select sentence: en loop type 4:" & sCadena)

        CerrarBBDD()
        bConexionMySql = AbrirBBDD("W", bX64)
        salida = False
        sCadena = ""

        WriteLog("*********** New loop  (4)********************:")

        sSelect = "SELECT * FROM Calendario WHERE idCompe = 30406 AND CodFase = 4 AND Jornada < 5"
        WriteLog("Testing Select sentence type: Loop of 20 select, SQL sentence " & sSelect)

        For i = 1 To 20
            Try
                dt = New DataTable
                Try

                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()
                Catch ex As Exception
                    WriteLog("Testing Select sentence type 5: Time en select numero " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls. Con error.")
                    WriteLog("Testing Select sentence type 5: nº Bucle = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit For
                End Try

                odbcDataReader = Nothing
                sCadena = ""
                Dim nu As Object
                For nu = 0 To dt.Rows.Count - 1
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item("nbVis"))
                Next

                dt.Dispose()
                dt = Nothing

                WriteLog("Testing Select sentencetyep type 5: Time in select nº " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

            Catch ex As Exception
                WriteLog("Testing Select sentence- type 5: nº loop = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try

        Next

        WriteLog("Testing Select sentence: en loop type 5:" & sCadena)

        CerrarBBDD()
        bConexionMySql = AbrirBBDD("W", bX64)
        salida = False
        sCadena = ""

        WriteLog("*********** New loop  (6)********************:")

        sSelect = "SELECT * FROM Calendario WHERE idCompe = 30406 AND CodFase = 4 AND Jornada < 2"
        WriteLog("Testing Select sentence type: Loop of 20 select, SQL sentence " & sSelect)

        For i = 1 To 20
            Try
                dt = New DataTable
                Try

                    odbcDataReader = New Odbc.OdbcDataAdapter(sSelect, odbcMySQL)
                    odbcDataReader.Fill(dt)
                    odbcDataReader.Dispose()

                Catch ex As Exception
                    WriteLog("Testing Select sentence type 6: Time en select numero " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls. Con error.")
                    WriteLog("Testing Select sentence type 6: nº Bucle = " & Trim(CStr(i)) & " str = " & sCadena & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                    salida = True
                    Exit For
                End Try

                odbcDataReader = Nothing
                sCadena = ""
                Dim nu As Object
                For nu = 0 To dt.Rows.Count - 1
                    sCadena = sCadena & "," & Trim(dt.Rows(nu).Item("nbVis"))
                Next

                dt.Dispose()
                dt = Nothing

                WriteLog("Testing Select sentencetyep type 6: Time in select nº " & Trim(CStr(i)) & " = " & Trim(CStr(hora1)) & "mls")

            Catch ex As Exception
                WriteLog("Testing Select sentence- type 6: nº loop = " & Trim(CStr(i)) & ", SQL sentence " & sSelect & ". ERR: " & ex.ToString)
                salida = True
                Exit For
            End Try

        Next

        WriteLog("Testing Select sentence: en loop type 6:" & sCadena)

    End Sub

    ''' <summary>
    ''' Returns True when the marker file c:\drasara\config\dockerplatform.txt, passed through
    ''' RutaLocal, exists, and False when it is absent or the check throws.
    ''' </summary>
    Public Function ComprobarPlataformaEjecucion() As Boolean


        Dim BUsandoDocker As Boolean = False

        Try

            If My.Computer.FileSystem.FileExists(RutaLocal("c:\drasara\config\dockerplatform.txt")) Then
                BUsandoDocker = True
            Else
            End If
        Catch ex As Exception
            BUsandoDocker = False
        End Try

        Return BUsandoDocker

    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a single-quoted SQL literal, e.g. it's
    ''' becomes it''s; all other characters, backslashes included, pass through unchanged.
    ''' </summary>
    Public Function FormatMysqlText(sTexto As String) As String
        Return Replace(sTexto, "'", "''")
    End Function

End Module
