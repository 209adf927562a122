' Imports sports-data XML files from a local folder and writes each match's date, status and
' scores into the MySql Calendario table. CargarArchivosF1_F3 scans for srml*.xml files and
' imports results files as calendar and result data. It moves standings files straight to their
' processed folder, and it stops once the shared MySql connection flag goes false.
' ActualizarDatosPartidoEnCalendario resolves the teams and the match id for the match held in the
' shared strF1 structure, then calls ActualizarDatosPartidoEnMySql, which writes that structure to
' one row and may set the global bGenerarQuiniela flag. strF1 must be filled before these calls,
' and the global flags are read and written across modules.
Imports System.Data.Odbc
Imports System.IO
Imports System.Xml
Imports OE_IMP_RESULTADOS_64.Mdl_Funciones
Imports OE_IMP_RESULTADOS_64.Mdl_Funciones_Comunes

Module Mdl_Elvitra

    Dim XmlFileEv As XmlDocument
    Dim XmlEvents As XmlNodeList
    Dim xmlPar As XmlNodeList
    Dim xmlItem As XmlNodeList
    ''' <summary>
    ''' Scratch text for a progress message; CargarArchivosF1_F3 overwrites it for each file.
    ''' </summary>
    Dim sTexto As String               'Texto auxiliar

    ''' <summary>
    ''' Carga los archivos de resultados (F1_F3) y los procesamos
    ''' </summary>
    ''' <param name="TipoAct">0=CAlendario, 1=Resultado o las dos cosas</param>
    Public Sub CargarArchivosF1_F3(TipoAct As Integer, szDir As String, DiasAntes As Short)
        Dim iVer As Short
        Dim FechaHoy As String
        Dim iTipoFich As Short
        Dim Fichero As String
        Dim szNombArchOld As String

        Dim fInfo() As String
        Dim szLineaCsv As String = ""

        Try
            ' Only the top level of the resolved local folder is scanned; if it cannot be read,
            ' the outer Catch logs the error and no file is processed. With no matching files
            ' UBound is -1, so the loop body never runs.
            fInfo = Directory.GetFiles(RutaLocal(szDir), "srml*.xml", SearchOption.TopDirectoryOnly)

            For iFich As Short = 0 To UBound(fInfo)
                iTipoFich = 0
                Fichero = fInfo(iFich)
                ' The type comes from a substring match on the whole path. A path with neither
                ' word stays type 0 and reaches Case Else, where it is logged but not moved. A
                ' path with both words goes through both rename helpers and is handled as
                ' standings.
                If InStr(fInfo(iFich), "results") <> 0 Then
                    Fichero = RenombrarMoverArchivoF1(fInfo(iFich))
                    iTipoFich = 1
                End If
                If InStr(fInfo(iFich), "standings") <> 0 Then
                    Fichero = RenombrarMoverArchivoF3(fInfo(iFich))
                    iTipoFich = 3
                End If
                ' Published globally so that error messages, such as the one in the generation
                ' Catch below, can name the file being processed.
                Mdl_Globales.strPartidoF1_F3.FicheroF1_F3 = Fichero

                ' Builds a local-time stamp shaped yyyymmdd-hhmmss, each part zero-padded.
                FechaHoy = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                FechaHoy = FechaHoy & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                FechaHoy = FechaHoy & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

                FechaHoy = String.Concat(New String() {FechaHoy, "-", String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour), String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute), String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)})

                Mdl_Globales.Maquina = My.Computer.Name
                sTexto = "Va procesar el archivo: " & Trim(Fichero)

                Select Case iTipoFich
                    Case 1       'Calendario y/o Resultados
                        Try
                            ' Any exception from the import becomes -1, so the file is still moved
                            ' below; only a return of 0 leads to generating outbound files.
                            iVer = ImportarResultadosCalendarioFutbol(TipoAct, Fichero, DiasAntes)
                        Catch ex As Exception
                            iVer = -1
                            WriteLog("Error Cargando calendario, archivo: " & Fichero & ", err:" & ex.ToString)
                        End Try
                        If iVer = 0 Then
                            ' For sport 101 only, two outbound files, CAL and CSF, are generated
                            ' for the competition from the same COM=<idCompe> line. If the first
                            ' call throws, the second is skipped and the error is logged.
                            If strF1.idDeporte = 101 Then
                                Try
                                    szLineaCsv = "COM=" & Trim(strF1.idCompe)
                                    Mdl_FuncionesResultados.Generar_Fichero_Para_Envio_Automatico(Mdl_Globales.odbcMySQL, Trim(strF1.idCompe), "CAL", szLineaCsv)
                                    Mdl_FuncionesResultados.Generar_Fichero_Para_Envio_Automatico(Mdl_Globales.odbcMySQL, Trim(strF1.idCompe), "CSF", szLineaCsv)
                                Catch ex As Exception
                                    WriteLog("Error Generando calendario, archivo: " & strPartidoF1_F3.FicheroF1_F3 & ", err:" & ex.ToString)
                                End Try
                            End If
                        End If

                        ' Results files are moved to the processed folder whether or not the
                        ' import succeeded.
                        MoverArchivoDirectorioProcesadosF1(Fichero)
                    Case 3    'Clasificación
                        MoverArchivoDirectorioProcesadosF3(Fichero)
                    Case Else
                        WriteLog("---> Tipo de archivo desconocido: " & Fichero)
                End Select

                ' A lost MySql connection, flagged globally by the called code, ends the scan;
                ' files not yet reached stay in the folder.
                If Mdl_Globales.bConexionMySql = False Then     'Intentamos acceder a MySql
                    Exit For
                End If
            Next

        Catch ex As Exception
            WriteLog("Error Intentando acceder a " & szDir & ".  Err:" & ex.ToString)
        End Try

    End Sub

#Region "Actualizar Calendario y Resultados"

    ''' <summary>
    ''' Resolves the teams of the match in strF1. When both team ids are positive, it guesses the
    ''' calendar match id and updates that row, logging if no row is found. Otherwise it reports an
    ''' unlinked team by log and mail.
    ''' </summary>
    Public Sub ActualizarDatosPartidoEnCalendario(odbcMySqlTmp As OdbcConnection, ByRef bConexionMySqlTmp As Boolean)
        Dim mensaje As String

        Try
            ELVITRA_GetCodigosGsEquipos(odbcMySqlTmp)    'Configura los IdGs de los equipos locales y visitantes

            ' Checks the module-wide flag, not the ByRef parameter, after the team lookup.
            If bConexionMySql = False Then Exit Sub 'Intentamos acceder a MySql

            CalcularFechaHora()   'En hora servidor

            If strF1.idLoc > 0 And strF1.idVis > 0 Then
                strF1.idPartidoGs = AdivinarIdPartidoGsMySql(odbcMySqlTmp, Mdl_Globales.bConexionMySql)
                If strF1.idPartidoGs > 0 Then
                    ActualizarDatosPartidoEnMySql(odbcMySqlTmp, Mdl_Globales.bConexionMySql)
                Else
                    mensaje = "Elvitra game_id = " & Trim(strF1.game_id) & ", Round_Type: " & Trim(strF1.round_type) & ", Matchday: " & Trim(CStr(strF1.matchday)) & ", Round_Number: " & Trim(CStr(strF1.round_number)) & vbCrLf
                    WriteLog("ActualizarDatosPartidoEnCalendario: No se encuentra el partido en el calendario: " & strF1.Competicion & " " & mensaje)
                End If
            Else
                ' A result of zero or less means the match is not linked. The alert is raised only
                ' while the connection is still up and the venue is not TBC, and mail code 50002
                ' goes out alongside the log entry.
                If CheckIfPartidoCasadoMySql(odbcMySqlTmp, bConexionMySql) <= 0 Then 'El partido no está vinculado
                    If bConexionMySql = True Then
                        If strF1.Venue <> "TBC" Then
                            WriteLog("ActualizarDatosPartidoEnCalendario: :ERROR, IMP_RES, Importando resultados. Hay algún equipo no casado con los id's de Elvitra en el partido : " & strF1.Competicion & " IdElvitraEqL=" & Trim(strF1.home_team_id) & ", idElvitraEqV= " & Trim(strF1.away_team_id))
                            Enviarcorreo(odbcMySqlTmp, "", "ERROR, IMP-RES, Importando resultados", "ActualizarDatosPartidoEnCalendario: Hay algún equipo no casado con los id's de Elvitra en el partido : " & strF1.Competicion & " idElvitraEqL=" & Trim(strF1.home_team_id) & ", idElvitraEqV= " & Trim(strF1.away_team_id), 50002)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            WriteLog("ActualizarDatosPartidoEnCalendario: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Actualizamos los datos de resultados en la tabla Calendario de MySql
    ''' </summary>
    ''' <param name="odbcMySqlTmp"></param>
    ''' <param name="bConexionMySqlTmp"></param>
    Public Sub ActualizarDatosPartidoEnMySql(odbcMySqlTmp As OdbcConnection, ByRef bConexionMySqlTmp As Boolean)
        ' Placeholders are positional, so each value must be added to lstValores in the same order
        ' as its ? in sqlUpd. Numeric fields are concatenated into the text instead.
        Dim sqlUpd As String
        Dim cmdUPD As OdbcCommand = Nothing
        Dim szUsrModif As String
        Dim szUsrAltaResult As String
        Dim szUsrModifResult As String
        Dim lstValores As New List(Of String)

        If bConexionMySqlTmp = False Then Exit Sub 'Intentamos acceder a MySql

        ' Audit stamps are the user prefix plus "ELVITRA-AUTO#" plus the current time.
        szUsrModif = usrModif + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        szUsrModifResult = usrModifResult + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        szUsrAltaResult = usrAltaResult + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")

        ' Setting idCal to its own value opens the SET list, so every later clause can start with
        ' a comma.
        sqlUpd = "UPDATE Calendario SET idCal = " & Trim(strF1.idPartidoGs)

        ' With no date, Fecha, Hora, FechaUtc and usrModif are left unchanged. Dashes and colons
        ' are stripped, so yyyy-mm-dd becomes yyyymmdd and hh:mm becomes hhmm; an empty time is
        ' written as an empty string.
        If strF1.szFecha <> "" Then
            sqlUpd = sqlUpd & ", Fecha = ?"
            lstValores.Add(Replace(strF1.szFecha, "-", ""))
            If Trim(strF1.szHora) <> "" Then
                sqlUpd = sqlUpd & ", Hora = ?"
                lstValores.Add(Replace(strF1.szHora, ":", ""))
            Else
                sqlUpd = sqlUpd & ", Hora = ''"
            End If
            sqlUpd = sqlUpd & ", FechaUtc = ?"
            lstValores.Add(strF1.szFecaUtc)
            ' usrModif is stamped only when the UTC date-time differs from the previous value.
            If strF1.szFecaUtc <> strF1.szFecaUtcOld Then
                sqlUpd = sqlUpd & ", usrModif= ?"
                lstValores.Add(szUsrModif)
            End If
        End If

        sqlUpd = sqlUpd & ", idEstado = " & Trim(CStr(strF1.estado))
        ' A first result, where the state moves from 0 to above 0, records usrAltaResul. It also
        ' sets bGenerarQuiniela when opcQuiniela is above 0.
        If (strF1.iEstadoPrevio = 0) And (strF1.estado > 0) Then
            sqlUpd = sqlUpd & ", usrAltaResul= ?"
            lstValores.Add(szUsrAltaResult)
            If strF1.opcQuiniela > 0 Then
                bGenerarQuiniela = True
            End If
        End If

        sqlUpd = sqlUpd & ", ResLoc = " & Trim(CStr(strF1.home_score))
        sqlUpd = sqlUpd & ", ResVis = " & Trim(CStr(strF1.away_score))
        sqlUpd = sqlUpd & ", PenLoc = " & Trim(CStr(strF1.home_penalty_score))
        sqlUpd = sqlUpd & ", PenVis = " & Trim(CStr(strF1.away_penalty_score))

        ' A non-empty usrModifResul sets bGenerarQuiniela even when opcQuiniela is 0.
        If strF1.usrModifResul <> "" Then
            sqlUpd = sqlUpd & ", usrModifResul = ?"
            lstValores.Add(Trim(strF1.usrModifResul))
            bGenerarQuiniela = True
        End If

        sqlUpd = sqlUpd & " WHERE idCompe = " & Trim(strF1.idCompe) _
               & " AND idCal = " & Trim(strF1.idPartidoGs)

        ' Any state change also sets the flag when opcQuiniela is above 0; this method only ever
        ' sets it and never clears it.
        If strF1.iEstadoPrevio <> strF1.estado Then
            If strF1.opcQuiniela > 0 Then
                bGenerarQuiniela = True
            End If
        End If

        Try
            ' Runs on the shared odbcMySQL connection. An execution error is logged and not
            ' rethrown, and the command is disposed either way.
            cmdUPD = New OdbcCommand(sqlUpd, odbcMySQL)
            ' Example: a date with a time, an unchanged UTC value, a state going from 0 to 2 and
            ' an empty usrModifResul bind four values in this order: Fecha, Hora, FechaUtc,
            ' usrAltaResul.
            For Each sValor As String In lstValores
                cmdUPD.Parameters.AddWithValue("?", sValor)
            Next
            cmdUPD.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("ActualizarDatosPartidoEnMySql: " & ex.ToString)
        Finally
            If cmdUPD IsNot Nothing Then cmdUPD.Dispose()
        End Try

    End Sub

#End Region

End Module
