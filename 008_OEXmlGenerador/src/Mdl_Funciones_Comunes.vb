' Shared helpers for the generator: they open and close the global ODBC connection odbcMySQL,
' write timestamped lines to per-day log files, create and prune folders under c:\infofutbol, and
' read or write control rows in the Seguridad and Noticias tables. Logging depends on FicheroLog
' and FicheroLogTenis, which GetnbFicheroLog and ComprobarSiCambioDeLog set, so those should run
' before WriteLog or WriteLogTenis. The Seguridad routines use whatever connection is already open
' in odbcMySQL, while GuardarComoCorreo opens its own connection and closes it, which leaves
' odbcMySQL set to Nothing for later callers. Most failures are caught and either logged or
' ignored, so callers see a default result rather than an exception.
Option Strict Off
Option Explicit On

Imports System.IO
Module Mdl_Funciones_Comunes


    ''' <summary>
    ''' Returns True only when OpenDatabase hands back a connection object; a Nothing result or any
    ''' exception gives False, and the exception is logged.
    ''' </summary>
    Public Function AbrirBBDD(ByVal TipoAcceso As String, ByVal bIs64BitProcess As Boolean) As Boolean

        AbrirBBDD = False

        ' Any earlier connection is closed first so that only one stays open; when odbcMySQL is
        ' already Nothing, the Close call throws and the empty Catch absorbs it.
        Try
            odbcMySQL.Close()
            odbcMySQL = Nothing
        Catch ex As Exception
        End Try

        Try
            bdODBC = New ODBCconnection
            ' TipoAcceso and bIs64BitProcess are passed straight through to OpenDatabase;
            ' GuardarComoCorreo calls this with "W".
            odbcMySQL = bdODBC.OpenDatabase("", "", "rallalin_allsports", 4, TipoAcceso, bIs64BitProcess)
            bdODBC = Nothing

            If IsNothing(odbcMySQL) = True Then
                AbrirBBDD = False
            Else
                AbrirBBDD = True
            End If

        Catch ex As Exception
            AbrirBBDD = False
            WriteLog("AbrirBBDD, ERR: " & ex.ToString)
        End Try


    End Function

    ''' <summary>
    ''' Errors are swallowed, so calling this with no open connection is harmless and still leaves
    ''' odbcMySQL at Nothing.
    ''' </summary>
    Public Sub CerrarBBDD()

        Try
            odbcMySQL.Close()
            odbcMySQL = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds a zero-padded timestamp by hand: "Z", "U" or "G" select GMT and append a trailing
    ''' "Z", and any other value gives local time with no zone suffix.
    ''' </summary>
    Public Function GetFechaHoy_yyyy_mm_dd_hh_mm_ss(ByVal TimeType As String)

        ' devuelve la fecha en formato yyyy-mm-ddThh:mm:ss del dia hoy
        Select Case TimeType
            Case "Z", "U", "G"
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" &
                                               String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" &
                                               String.Format("{0:00}", My.Computer.Clock.GmtTime.Day) & "T" &
                                               String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" &
                                               String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" &
                                               String.Format("{0:00}", My.Computer.Clock.GmtTime.Second) & "Z"
            Case Else
                GetFechaHoy_yyyy_mm_dd_hh_mm_ss = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & "-" &
                                               String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" &
                                               String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "T" &
                                               String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" &
                                               String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" &
                                               String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        End Select

    End Function

    ''' <summary>
    ''' Returns the path of the main log for today's local date, in a folder named yyyymmdd under
    ''' c:\infofutbol\log, and as a side effect points FicheroLogTenis at the tennis log in the same
    ''' folder.
    ''' </summary>
    Public Function GetnbFicheroLog() As String

        Dim nbFichero As String
        Dim sDir As String
        Dim sDia As String = ""

        ' The day string has no separators, for example year, month 5, day 7 gives "yyyy0507",
        ' which is the folder-name form that ComprobarSiEnvioLogs rebuilds from stored timestamps.
        sDia = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        sDir = "\infofutbol\log\" & sDia

        'miro si existe c:\infofutbol\log\<dia>, si no existe lo creo
        CrearDirectoriosNecesarios("c:", sDir)

        sDir = "c:\infofutbol\log\" & sDia & "\OE_Xml_Generador_32.log"
        nbFichero = sDir

        FicheroLogTenis = "c:\infofutbol\log\" & sDia & "\OE_IMP_Tenis_32.log"

        Return nbFichero

    End Function

    ''' <summary>
    ''' Returns True when today's main log file does not exist yet, which in practice means the
    ''' first call on a new local day; it then writes a header line with the machine name and
    ''' Version. Any exception gives False.
    ''' </summary>
    Public Function ComprobarSiCambioDeLog() As Boolean

        Try
            ComprobarSiCambioDeLog = False
            Dim sDir As String
            sDir = GetnbFicheroLog()

            If My.Computer.FileSystem.FileExists(RutaLocal(sDir)) = False Then

                ComprobarSiCambioDeLog = True

                WriteLog("**********  " & My.Computer.Name & "  ************* Version = " & Version)
                WriteLogTenis("**********  " & My.Computer.Name & "  ************* Version = " & Version)

            End If

            ' FicheroLog is assigned on every successful call, not only when the day changes, so
            ' later WriteLog calls always target today's file.
            FicheroLog = sDir

        Catch ex As Exception
            ComprobarSiCambioDeLog = False
        End Try

    End Function

    ''' <summary>
    ''' Appends a single GMT-stamped line to FicheroLog; failures are swallowed so logging can never
    ''' stop the caller.
    ''' </summary>
    Sub WriteLog(ByVal Texto As String)

        Dim sHoraSis As String
        Dim iFile As Integer
        Dim HayError As Boolean
        Dim txt As String

        ' File number 10 is fixed here, while WriteLogTenis uses 11, so the two logs never share a
        ' VB file handle.
        iFile = 10
        HayError = False

        sHoraSis = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
        txt = Trim(sHoraSis) & ": " & Texto

        Try

            ' Open the file.
            FileOpen(iFile, RutaLocal(FicheroLog), OpenMode.Append)
            ' Send a string to be printed.
            PrintLine(iFile, txt)

            ' Close the file.
            FileClose(iFile)

        Catch ex As Exception
            HayError = True
        End Try

    End Sub

    ''' <summary>
    ''' Same as WriteLog but targets FicheroLogTenis with file number 11; the two writers are
    ''' independent.
    ''' </summary>
    Sub WriteLogTenis(ByVal Texto As String)

        Dim sHoraSis As String
        Dim iFile As Integer
        Dim HayError As Boolean
        Dim txt As String

        iFile = 11
        HayError = False

        sHoraSis = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
        txt = Trim(sHoraSis) & ": " & Texto

        Try

            ' Open the file.
            FileOpen(iFile, RutaLocal(FicheroLogTenis), OpenMode.Append)
            ' Send a string to be printed.
            PrintLine(iFile, txt)

            ' Close the file.
            FileClose(iFile)

        Catch ex As Exception
            HayError = True
        End Try

    End Sub

    ''' <summary>
    ''' Creates each folder level of szDir under sDiscoBase in turn, for example "c:" plus
    ''' "\infofutbol\log\d" creates c:\infofutbol, then c:\infofutbol\log, then c:\infofutbol\log\d.
    ''' </summary>
    Public Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)

        Dim Dirs() As String
        Dim hay As Boolean
        Dim s, sDirectorioACrear As String
        Dim i As Short

        Try
            ' A leading backslash yields an empty first element, and doubled backslashes yield
            ' empty elements too; the blank check below skips all of these.
            Dirs = Split(szDir, "\")

            ' A base path that does not end in a backslash gets one, so "c:" and "c:\" both
            ' produce "c:\" as the starting prefix.
            hay = Mid(sDiscoBase, Len(sDiscoBase), 1) <> "\"

            If hay Then
                sDirectorioACrear = sDiscoBase & "\"
            Else
                sDirectorioACrear = sDiscoBase
            End If


            For i = 0 To Dirs.Length - 1
                s = Trim(Dirs(i))

                If s <> "" Then
                    sDirectorioACrear = sDirectorioACrear & Dirs(i)
                    If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sDirectorioACrear)) Then
                        ' A failed create is ignored and the loop still appends the separator, so
                        ' later levels are attempted and fail quietly in the same way.
                        Try
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sDirectorioACrear))
                        Catch ex As Exception
                        End Try

                        sDirectorioACrear = sDirectorioACrear & "\"
                    Else
                        sDirectorioACrear = sDirectorioACrear & "\"
                    End If
                End If
            Next i

        Catch ex As Exception
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes files whose last-write date is more than iDiasADejar days before today, then removes
    ''' subfolders left with no recent files.
    ''' </summary>
    Public Sub BorrarRecorriendoDirectorios(ByVal sDirectorioABorrar As String, ByVal iDiasADejar As Short)

        Dim iHayFicherosActuales As Integer
        Dim dHoy As System.DateTime
        Dim iAnyo, iMes, iDia As Integer
        Dim sDirectoriosABorrar As String
        Dim sFichero As String
        Dim sAnyo, sMes, sDia, sFecha As String
        Dim sFechaLimite As String
        Dim FILEIOoption As FileIO.SearchOption


        iAnyo = My.Computer.Clock.LocalTime.Year
        iMes = My.Computer.Clock.LocalTime.Month
        iDia = My.Computer.Clock.LocalTime.Day

        ' DateSerial normalises a day below 1, so day 3 minus 7 gives day -4, which rolls back
        ' into the last days of the previous month.
        dHoy = DateSerial(iAnyo, iMes, iDia - iDiasADejar)
        iAnyo = dHoy.Year
        iMes = dHoy.Month
        iDia = dHoy.Day

        ' The limit is kept as a fixed-width yyyymmdd string, so a plain string comparison orders
        ' dates correctly: "20230131" < "20230201" holds character by character.
        sFechaLimite = String.Format("{0:0000}", iAnyo) & String.Format("{0:00}", iMes) & String.Format("{0:00}", iDia)

        Try

            ' Each subfolder is first cleaned recursively, then its files are checked;
            ' iHayFicherosActuales counts the files that are kept.
            For Each sDirectoriosABorrar In My.Computer.FileSystem.GetDirectories(RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories)

                BorrarRecorriendoDirectorios(sDirectoriosABorrar, iDiasADejar)
                iHayFicherosActuales = 0

                For Each sFichero In My.Computer.FileSystem.GetFiles(RutaLocal(sDirectoriosABorrar), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    dHoy = My.Computer.FileSystem.GetFileInfo(RutaLocal(sFichero)).LastWriteTime
                    sAnyo = String.Format("{0:0000}", dHoy.Year)
                    sMes = String.Format("{0:00}", dHoy.Month)
                    sDia = String.Format("{0:00}", dHoy.Day)
                    sFecha = sAnyo & sMes & sDia

                    ' Only the calendar day of LastWriteTime is compared, so a file written on the
                    ' limit day itself is kept whatever its hour.
                    If sFecha < sFechaLimite Then
                        Try
                            My.Computer.FileSystem.DeleteFile(RutaLocal(sFichero))
                        Catch ex As Exception
                        End Try

                    Else
                        iHayFicherosActuales += 1
                    End If

                Next

                ' A folder is removed only when none of its files were kept, and
                ' ThrowIfDirectoryNonEmpty makes the delete fail, silently, if anything is still
                ' inside it, such as subfolders or files whose deletion failed.
                If iHayFicherosActuales = 0 Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory(RutaLocal(sDirectoriosABorrar), FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                    Catch ex As Exception
                    End Try
                End If

            Next

        Catch ex As Exception
        End Try

        ' A last pass applies the same date rule to files reached from the starting folder itself,
        ' which the loop above never deletes.
        Try

            For Each sFichero In My.Computer.FileSystem.GetFiles(RutaLocal(sDirectorioABorrar), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                dHoy = My.Computer.FileSystem.GetFileInfo(RutaLocal(sFichero)).LastWriteTime
                sAnyo = String.Format("{0:0000}", dHoy.Year)
                sMes = String.Format("{0:00}", dHoy.Month)
                sDia = String.Format("{0:00}", dHoy.Day)
                sFecha = sAnyo & sMes & sDia

                If sFecha < sFechaLimite Then
                    Try
                        My.Computer.FileSystem.DeleteFile(RutaLocal(sFichero))
                    Catch ex As Exception
                    End Try

                Else
                    iHayFicherosActuales += 1
                End If

            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Queues a message as a new row in Noticias; it does nothing when strParam.e_mail is empty or
    ''' the database cannot be opened.
    ''' </summary>
    Public Sub GuardarComoCorreo(ByVal sTema As String, ByVal sTexto As String, ByVal TipoCorreo As Integer)

        Dim sSQL As String
        Dim objAdapter As Odbc.OdbcDataAdapter
        Dim a As Odbc.OdbcCommandBuilder
        Dim ds As DataSet
        Dim dr As DataRow
        Dim sHoraSis As String
        Dim iId As Integer
        Dim sTextoNoti As String

        ' TipoCorreo 0 is stored as idSeccion 50000, and any other value is stored unchanged.
        If TipoCorreo = 0 Then
            iId = 50000
        Else
            iId = TipoCorreo
        End If


        If strParam.e_mail <> "" Then

            ' Opening here replaces any connection already held in odbcMySQL, and CerrarBBDD at
            ' the end sets it to Nothing, so callers must reopen before running further queries.
            If AbrirBBDD("W", bX64) = True Then

                ' The recipient, subject and body are joined with "####" into a single Noticia
                ' field, for example "a@b####Subject####Body".
                sTextoNoti = strParam.e_mail & "####" & sTema & "####" & sTexto
                ' The select is for idSeccion -1, and its only use here is to load the table
                ' schema into the DataSet so that the command builder can generate the INSERT used
                ' by Update.
                sSQL = "SELECT *  FROM Noticias WHERE idSeccion=" & "-1"

                Try
                    objAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                    a = New Odbc.OdbcCommandBuilder(objAdapter)
                    ds = New DataSet
                    objAdapter.Fill(ds)
                Catch ex As Exception
                    WriteLog("GuardarComoCorreo, ERR: " & ex.ToString)
                    Exit Sub
                End Try

                dr = ds.Tables(0).NewRow()
                dr.Item("idSeccion") = iId
                dr.Item("Noticia") = sTextoNoti
                dr.Item("idCompe") = -1

                ' FechaCreacion holds the GMT timestamp string with its "Z" suffix.
                sHoraSis = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
                dr.Item("FechaCreacion") = sHoraSis
                dr.Item("Prioridad") = 1

                ds.Tables(0).Rows.Add(dr)

                Try
                    objAdapter.Update(ds)
                Catch ex As Exception
                    WriteLog("GuardarComoCorreo, ERR: " & ex.ToString)
                End Try
                objAdapter = Nothing
                a = Nothing
                ds = Nothing

                CerrarBBDD()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Upserts a heartbeat row in Seguridad keyed by miNb in FinCopia, setting InicioCopia to the
    ''' current GMT time; it expects odbcMySQL to be open already.
    ''' </summary>
    Public Sub ActualizarActividad(ByVal miNb As String)

        Dim objCMD As Odbc.OdbcCommand
        Dim iResu As Integer
        Dim sHoraSis As String
        Dim sSQL As String

        Try
            sHoraSis = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")

            sSQL = "UPDATE Seguridad SET InicioCopia ='" & sHoraSis & "'"
            ' The match ignores case because both sides are upper-cased, so "gex-pc1" and
            ' "GEX-PC1" update the same row.
            sSQL = sSQL & " WHERE UCASE(FinCopia) = ?"

            objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
            objCMD.Parameters.AddWithValue("@FinCopia", UCase(miNb))

            Try
                iResu = objCMD.ExecuteNonQuery
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' A failed UPDATE is treated like zero rows affected, so the INSERT below is still
                ' attempted.
                iResu = 0
            End Try

            objCMD = Nothing

            'Si no se ha actualizado (porque no existe) lo inserto
            If iResu = 0 Then

                sSQL = "INSERT INTO Seguridad (InicioCopia, FinCopia) VALUES ('"
                sSQL = sSQL & sHoraSis & "', ?)"
                objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                ' The INSERT stores miNb exactly as given, not upper-cased; later UPDATE calls
                ' still find it through UCASE.
                objCMD.Parameters.AddWithValue("@FinCopia", miNb)

                Try
                    iResu = objCMD.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog(ex.ToString)
                End Try

                objCMD = Nothing
            End If


        Catch ex As Exception
            WriteLog(" ActualizarActividad, ERR: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Checks Seguridad for a stop request addressed to this machine for the function sFunc, and
    ''' returns True once such a request is found. It also runs the cleanup statements, whose errors
    ''' are ignored. Any failure before that point gives False.
    ''' </summary>
    Public Function ComprobarSiParar(ByVal sFunc As String) As Boolean

        Dim sSQL, sNbBuscado, sNbBuscadoInac, sHoraSis As String
        Dim iResu As Integer
        Dim objCMD As Odbc.OdbcCommand

        sHoraSis = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" &
                   String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" &
                   String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

        sHoraSis = sHoraSis & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" &
                   String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" &
                   String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)

        ' The two request keys have the form "PARAR-<sFunc>-<MACHINE>" and
        ' "PARAR-<sFunc>-INAC-<MACHINE>", with the machine name upper-cased.
        sNbBuscado = "PARAR-" & sFunc & "-" & UCase(My.Computer.Name)
        sNbBuscadoInac = "PARAR-" & sFunc & "-INAC-" & UCase(My.Computer.Name)

        ComprobarSiParar = False

        Try

            sSQL = "SELECT * FROM Seguridad WHERE FinCopia = ? OR FinCopia = ?"

            Try

                objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)
                objCMD.Parameters.AddWithValue("@FinCopiaInac", sNbBuscadoInac)
                iResu = objCMD.ExecuteNonQuery
                objCMD = Nothing

                ' The return value is set before the cleanup runs, so a failure in any later
                ' statement does not change the result.
                If iResu > 0 Then

                    ComprobarSiParar = True

                    sSQL = "UPDATE Seguridad SET FinCopia = ? WHERE FinCopia = ? OR FinCopia = ?"

                    Try
                        objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                        ' Matching rows are rewritten to "PARADO-<sFunc>-<MACHINE>", which marks
                        ' the request as handled.
                        objCMD.Parameters.AddWithValue("@Parado", "PARADO" & "-" & sFunc & "-" & UCase(My.Computer.Name))
                        objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)
                        objCMD.Parameters.AddWithValue("@FinCopiaInac", sNbBuscadoInac)
                        iResu = objCMD.ExecuteNonQuery
                        objCMD = Nothing

                        Try
                            sSQL = "DELETE FROM Seguridad WHERE FinCopia = ? OR FinCopia = ?"
                            objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                            objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)
                            objCMD.Parameters.AddWithValue("@FinCopiaInac", sNbBuscadoInac)
                            iResu = objCMD.ExecuteNonQuery
                            objCMD = Nothing
                        Catch ex As Exception
                        End Try

                        ' This machine's "IMP-TENIS-", "INAC-IMP-TENIS-" and "GEX-" heartbeat rows
                        ' are each deleted in their own Try, so one failure does not stop the
                        ' others.
                        Try
                            sNbBuscado = "IMP-TENIS-" & UCase(My.Computer.Name)
                            sSQL = "DELETE FROM Seguridad WHERE FinCopia = ?"
                            objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                            objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)

                            iResu = objCMD.ExecuteNonQuery
                            objCMD = Nothing
                        Catch ex As Exception
                        End Try

                        Try
                            sNbBuscado = "INAC-IMP-TENIS-" & UCase(My.Computer.Name)
                            sSQL = "DELETE FROM Seguridad WHERE FinCopia = ?"
                            objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                            objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)
                            iResu = objCMD.ExecuteNonQuery
                            objCMD = Nothing
                        Catch ex As Exception
                        End Try

                        Try
                            sNbBuscado = "GEX-" & UCase(My.Computer.Name)
                            sSQL = "DELETE FROM Seguridad WHERE FinCopia = ?"
                            objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                            objCMD.Parameters.AddWithValue("@FinCopia", sNbBuscado)
                            iResu = objCMD.ExecuteNonQuery
                            objCMD = Nothing
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                    End Try

                End If

            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Handles log-upload requests: each Seguridad row keyed "BOG##&lt;MACHINE&gt;" names a day
    ''' whose log folder is passed to Compress, and the request rows are then deleted.
    ''' </summary>
    Public Sub ComprobarSiEnvioLogs()

        Dim sSQL, sHoraSis, sLiteral As String
        Dim sFecha() As String
        Dim objDataAdapter As Odbc.OdbcDataAdapter
        Dim objDataTable As DataTable
        Dim iFilCertificados, i, iRegs As Integer
        Dim objCMD As Odbc.OdbcCommand
        Dim iRes As Integer
        Dim iContInserts As Integer
        Dim sDiaALanzar, sDir As String
        Dim myDir As DirectoryInfo

        ' Nothing happens when no FTP address is configured in strFtpLog.ftpAdd.
        If strFtpLog.ftpAdd = "" Then
            Exit Sub
        Else

        End If

        sLiteral = "BOG##" & UCase(My.Computer.Name)

        'Obtengo los dias que debo mandar
        Try
            sSQL = "SELECT * FROM Seguridad WHERE FinCopia = ?"
            objDataTable = New DataTable
            Try
                objDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                objDataAdapter.SelectCommand.Parameters.AddWithValue("@FinCopia", sLiteral)
                objDataAdapter.Fill(objDataTable)
                objDataAdapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("ComprobarSiEnvioLogs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            objDataAdapter = Nothing
            If objDataTable.Rows.Count > 0 Then

                For i = 0 To objDataTable.Rows.Count - 1
                    Try
                        ' InicioCopia is expected in the form yyyy-mm-ddThh:mm:ss; the part before
                        ' "T" with dashes removed gives the yyyymmdd folder name that
                        ' GetnbFicheroLog creates.
                        sHoraSis = Trim(objDataTable.Rows(i).Item("InicioCopia"))

                        sFecha = Split(sHoraSis, "T")

                        sDir = "c:\infofutbol\log\" & Replace(sFecha(0), "-", "")

                        myDir = New DirectoryInfo(RutaLocal(sDir))
                        Compress(myDir)

                    Catch ex As Exception
                        WriteLog("ComprobarSiEnvioLogs, Err: " & ex.ToString)
                    End Try

                Next

                'Borro el nombre buscado
                sSQL = "DELETE FROM Seguridad WHERE FinCopia = ?"
                ' The requests are deleted only after every row has been attempted; if this delete
                ' fails, the rows remain and are processed again on the next call.
                Try
                    objCMD = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                    objCMD.Parameters.AddWithValue("@FinCopia", sLiteral)
                    iRes = objCMD.ExecuteNonQuery
                    objCMD = Nothing
                Catch ex As Exception
                    WriteLog("ComprobarSiEnvioLogs: SQL sentence " & sSQL & "Err: " & ex.ToString)
                End Try
            End If

            objDataTable = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the marker file dockerplatform.txt exists in c:\infofutbol\config, and
    ''' False when it is missing or the check throws.
    ''' </summary>
    Public Function ComprobarPlataformaEjecucion() As Boolean

        ComprobarPlataformaEjecucion = False

        Try

            'Verifico si Docker gestionado por GEX
            If My.Computer.FileSystem.FileExists(RutaLocal("c:\infofutbol\config\dockerplatform.txt")) = True Then
                'Estoy en una plaforma dockerizada
                ComprobarPlataformaEjecucion = True
            Else

            End If
        Catch ex As Exception
            ComprobarPlataformaEjecucion = False
        End Try

    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal, for example it's
    ''' becomes it''s.
    ''' </summary>
    Public Function FormatMysqlText(ByVal sTexto As String) As String

        FormatMysqlText = Replace(sTexto, "'", "''")

    End Function


End Module
