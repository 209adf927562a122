' Generates calendar XML files of types CND, CNF, CNC and CDV for one competition from tables read
' through odbcMysql, checks them and publishes them. CNC_Preparar loads sport-specific lookups and
' picks the types. CNC_Generar works out the last and next phase and round, then writes a DG
' header, the Fase/Jor/Par tree with Prb or Ptd children where needed, and an AEs list of
' cancelled matches. It checks that the tags balance, then hands the file to SalvarFicheroAEnviar
' or copies it to the online folder. The writers share outside variables such as streamWriter,
' sLinea, sql, sFichero_CNF, Datos_Jornada and strDatosEnvio, so this order matters.
Imports System.IO
Imports System.IO.Path
Imports System.Xml
Imports System.Data.Odbc
Imports ALVIREN.Variables_Globales


Module Mdl_Xml_CNC
    ''' <summary>
    ''' Entry point for one run. It prepares sport-specific lookup data, decides from
    ''' Datos_DLL.TipoXml which calendar files to produce, generates them in sequence and, once all
    ''' succeed, flags the competition's calendar rows as sent. It returns 0 on success and -2001
    ''' for an unknown file type or any exception, with the text in sMensaje. Otherwise it returns
    ''' the first non-zero code from CNC_Generar, which stops the run before any sent flag is
    ''' written. When Sacar_Datos_Competicion returns False, nothing is generated and the result
    ''' stays 0.
    ''' </summary>
    Public Function CNC_Preparar(ByRef sMensaje As String) As Short

        Dim i As Integer
        Dim iErr As Short
        Dim Err As Exception
        Dim iComInicio As Integer
        Dim iComFinal As Integer
        Dim sResultado As String
        Dim sResultadoSql As String
        Dim sTipoXml As String

        CNC_Preparar = 0

        Try

            Select Case Datos_Compe.idDeporte

                Case 10  'COMPETICIONES DE TIPO MOTO GP
                    ' En MOTOS: Se puede generar el archivo XML para una competición individual o para todas las divisiones de una competición
                    T_COMPE_MOTOS = Split(Sacar_IDS_Competiciones_Motos(Datos_Param.iCom), ",")
                    ' Even for motorcycles, start and end are the same competition, so the loop
                    ' below handles only Datos_Param.iCom; the id list is only stored in
                    ' T_COMPE_MOTOS.
                    iComInicio = Datos_Param.iCom
                    iComFinal = Datos_Param.iCom

                    ' Called before any file is generated, so whatever it prepares is in place
                    ' when CNC_GANADOR_MOTOS is used for finished races of sport 10.
                    Call CNC_Rellenar_Array_GANADOR_MOTOS()

                Case 112, 12  'COMPETICIONES DE TIPO PELOTA A MANO

                    ' Loaded once here, before CNC_Generar_Seccion_Partido asks Get_Abr_Jugador
                    ' for the CORL and CORV codes of pelota matches.
                    Call CargarAbrJugadoresDataset(Datos_Param.iCom, Datos_Compe.Division)

                    iComInicio = Datos_Param.iCom
                    iComFinal = Datos_Param.iCom

                Case Else

                    iComInicio = Datos_Param.iCom
                    iComFinal = Datos_Param.iCom

            End Select

            ' Every branch of the Select above sets start and end to the same id, so this loop
            ' runs exactly once.
            For i = iComInicio To iComFinal
                'Averiguar el idCompeUnico, TipoCompe, Deporte y TemporadaGaleon.
                If Sacar_Datos_Competicion(i) Then

                    ' Crear directorios de almacén para los archivos XML, si no existen
                    sResultado = Crear_Directorios(Datos_DLL.Unidad_Almacen, Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Compe.idCompe) & "\")

                    ' Tabla temporal de datos de equipo
                    Call Cargar_Array_Datos_Equipo(i)

                    ' By this point two things are ready, and both must come before generation.
                    ' One is the store folder, named by idCompe padded to five digits (e.g. 123
                    ' gives 00123), which CNC_Generar writes into. The other is the team data that
                    ' CNC_Generar_Seccion_Partido reads through Get_Array_Datos_Equipos.
                    sTipoXml = Datos_DLL.TipoXml

                    ' Single types produce one file each. "CAL" produces a chain of files in which
                    ' each call runs only if the previous one returned 0, so the first failure
                    ' ends the chain with its code.
                    Select Case sTipoXml

                        Case "CND"

                            iErr = CNC_Generar("CND", sMensaje, "")

                        Case "CNF"

                            iErr = CNC_Generar("CNF", sMensaje, "")

                        Case "CNC"

                            iErr = CNC_Generar("CNC", sMensaje, "")

                        Case "CDV"

                            iErr = CNC_Generar("CDV", sMensaje, "")

                        Case "CAL"

                            ' Pelota sports add CND to the chain after CNF and CNC; their type 11
                            ' competitions then finish with CDV, the file built from
                            ' CalendarioDavis ties.
                            Select Case Datos_Compe.idDeporte
                                Case 112, 12, 212  'COMPETICIONES DE TIPO PELOTA A MANO

                                    Select Case Datos_Compe.idTipoCompe

                                        Case 11
                                            iErr = CNC_Generar("CNF", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CNC", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CND", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CDV", sMensaje, "")

                                        Case Else

                                            iErr = CNC_Generar("CNF", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CNC", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CND", sMensaje, "")

                                    End Select

                                Case Else

                                    Select Case Datos_Compe.idTipoCompe

                                        Case 11
                                            iErr = CNC_Generar("CNF", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CNC", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CDV", sMensaje, "")

                                        ' For these competition types the CNC file is generated
                                        ' once and CNC_Generar copies it as CNF, rewriting FN and
                                        ' FG in the copy. The CNF file therefore holds the same
                                        ' matches as CNC instead of running the CNF query.
                                        Case 1, 4, 5, 7
                                            iErr = CNC_Generar("CNC", sMensaje, "CNF")

                                        Case Else

                                            iErr = CNC_Generar("CNF", sMensaje, "")
                                            If iErr = 0 Then iErr = CNC_Generar("CNC", sMensaje, "")

                                    End Select

                            End Select

                        Case Else

                            ' Any other type ends the run with -2001 before anything is marked as
                            ' sent.
                            sMensaje = "No está contemplado sacar un Calendario con las siglas " & UCase(Datos_DLL.TipoXml)
                            CNC_Preparar = -2001
                            Exit Function

                    End Select

                    ' A failure in any file stops processing here, so the Enviado flags below are
                    ' set only after every requested file was generated and published.
                    If iErr <> 0 Then

                        CNC_Preparar = iErr
                        Exit Function

                    End If

                    Select Case Datos_Compe.idDeporte

                        Case 12, 112, 212, 19, 119, 219, 72, 172, 272

                    End Select

                    ' Marcar Calendario como enviado (Y: Calendario.Enviado)

                    sql = "SET Enviado = 1 WHERE idLoc >= 0 AND idVis >= 0"
                    ' Only rows with non-negative idLoc and idVis are flagged, the same filter the
                    ' CNF query applies; the competition id is appended as a number.
                    sql &= " AND idCompe = " & Datos_Compe.idCompe.ToString

                    ' The statement is built as the SET/WHERE tail first and then prefixed with
                    ' the table name; it runs on the shared odbcMysql connection.
                    sql = "UPDATE Calendario " & sql

                    sResultadoSql = ExecuteSqlSentence(odbcMysql, sql)


                    ' Eventos de Copa Davis: UPDATE Calendario.Enviado = 1 para los partidos individuales

                    Select Case Datos_Compe.idTipoCompe

                        Case 11

                            sql = "UPDATE CalendarioDavis SET Enviado = 1 WHERE idLoc >= 0 AND idVis >= 0"
                            sql &= " AND idCompe = " & Datos_Compe.idCompe.ToString

                            sResultadoSql = ExecuteSqlSentence(odbcMysql, sql)

                    End Select

                End If

            Next

        Catch Err
            ' Any unexpected exception, including one raised inside a helper, becomes -2001 with
            ' the full exception text.
            sMensaje = "ERROR: " & Err.ToString
            CNC_Preparar = -2001

        End Try

    End Function

    ''' <summary>
    ''' Writes one calendar file of type sTipoXml, checks that its tags balance and publishes it.
    ''' When sCopiarFic is given, it also writes a renamed copy whose FN and FG name the copy, and
    ''' publishes that too. Codes: -7777 file cannot be opened, -8888 error while writing, -9999
    ''' unbalanced tags (mismatch text in sMensaje), -2003 copy to the online folder failed, -2004
    ''' local copy failed. It also passes on any code from SalvarFicheroAEnviar or
    ''' CNC_Cambiar_Atributos_FN_FG.
    ''' </summary>
    Public Function CNC_Generar(ByVal sTipoXml As String, ByRef sMensaje As String, ByVal sCopiarFic As String) As Short

        Dim iTiempoIni, iTiempoFin As Integer
        Dim sDirectorio, sMensajeA, sResultado, sMensajeD As String
        Dim iErr As Short
        Dim Err As Exception

        iTiempoIni = 0
        iTiempoFin = 0
        CNC_Generar = 0

        ' Tiempo de inicio

        iTiempoIni = My.Computer.Clock.TickCount

        ' Sacar array de fases y jornadas

        CNC_Buscar_Fase_Jornada(Datos_Compe.idCompe)

        ' Nombre del archivo XML final
        sFichero_CNF = sTipoXml & "_" & String.Format("{0:00000}", Datos_Compe.idCompe) & ".Xml"

        ' sDirectorio is the same five-digit folder created in CNC_Preparar. The name built above
        ' lives in the shared sFichero_CNF, which the DG section reads for FN and FG; e.g. type
        ' CNC and idCompe 42 give CNC_00042.Xml. Datos_Jornada has just been filled by
        ' CNC_Buscar_Fase_Jornada and is also read by the DG section.
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Compe.idCompe) & "\"

        Try

            ' Append is False, so an earlier file with the same name is overwritten. The shared
            ' streamWriter opened here is the one every section writer below uses.
            streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF), False, System.Text.Encoding.UTF8)

        Catch Err
            sMensaje = "ERROR. No se puede abrir para escritura el archivo: " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & _
                       ". " & Err.ToString
            CNC_Generar = -7777
            Exit Function

        End Try


        ' Volcar datos generales y partidos en el archivo XML final

        Try

            ' Chr(34) is the double quote, used throughout the module to delimit attribute values.
            streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
            streamWriter.WriteLine("<Calendario>")

            ' Besides writing the DG line, this resets and fills strDatosEnvio for this file.
            Call CNC_Generar_Seccion_Datos_Generales(sTipoXml)

            sMensajeD = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            ' Types 1, 4, 7 and 8, and types 2, 6 and 11, use the phase/round writer. Only a CDV
            ' file for types 2, 6 or 11 uses the tie writer with individual sub-matches. Other
            ' types write no match section, and both writers return an empty string.
            Select Case Datos_Compe.idTipoCompe

                Case 1, 4, 7, 8

                    sResultado = CNC_Generar_Partidos_Ligas_Eliminatorias(sTipoXml)

                Case 2, 6, 11

                    Select Case sTipoXml

                        Case "CDV"

                            sResultado = CNC_Generar_Partidos_Copa_Davis(sTipoXml)

                        Case Else

                            sResultado = CNC_Generar_Partidos_Ligas_Eliminatorias(sTipoXml)

                    End Select

            End Select

            ' Matches in state 100, which the match queries leave out, are listed after the phases
            ' as AE entries.
            Call CNC_Generar_Partidos_Cancelados(Datos_Compe.idCompe)

            streamWriter.WriteLine("</Calendario>")

            ' Cerrar el archivo XML
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

        Catch Err
            ' The writer is closed before returning, so the partly written file is released before
            ' the error code is set.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            sMensaje = "Error: CNC_Generar " & Err.ToString
            CNC_Generar = -8888
            Exit Function

        End Try

        sMensajeA = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & _
                    String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        ' Each opening prefix is counted against the closing tag at the same position in the
        ' second list. A non-empty result names the first mismatch and turns into -9999.
        sMensaje = CNC_Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, _
                                           "<Calendario>,<DG,<Fase,<Jor,<Par,<Ptd", _
                                           "</Calendario>,</DG,</Fase,</Jor,</Par,</Ptd")

        If sMensaje <> "" Then

            CNC_Generar = -9999
            Exit Function

        Else

            ' A case-insensitive "REMOTO" anywhere in the online directory setting selects sending
            ' through SalvarFicheroAEnviar instead of a direct file copy.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                iErr = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, sMensaje)

                If iErr <> 0 Then
                    sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & _
                               " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    CNC_Generar = iErr
                    Exit Function
                End If

                ' bErrorGenerando is cleared only after a successful hand-off, in either branch.
                bErrorGenerando = False

            Else

                Try
                    ' Overwrite is True, so an existing file of the same name in the online folder
                    ' is replaced.
                    File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF), _
                              RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNF), True)

                    bErrorGenerando = False

                Catch Err

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & _
                               " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNF
                    sMensaje = sMensaje & vbNewLine & "(" & Err.Message.ToString & ")"
                    CNC_Generar = -2003
                    Exit Function

                End Try

            End If

            ' Without a copy name the work ends here after logging the elapsed time, e.g. a
            ' difference of 12345 ticks prints "DURACIÓN CNC: 12.345" (12345 \ 1000 = 12, 12345
            ' Mod 1000 = 345).
            If sCopiarFic = "" Then

                ' Tiempo de final
                iTiempoFin = My.Computer.Clock.TickCount
                Debug.WriteLine("DURACIÓN " & sTipoXml & ": " & Trim(CStr((iTiempoFin - iTiempoIni) \ 1000)) & "." & String.Format("{0:000}", (iTiempoFin - iTiempoIni) Mod 1000))

            Else

                ' The copy keeps the idCompe suffix and only swaps the prefix, e.g. CNF_00042.Xml
                ' next to CNC_00042.Xml in the same store folder; sFichero_CNC is not a local
                ' variable.
                sFichero_CNC = sCopiarFic & "_" & String.Format("{0:00000}", Datos_Compe.idCompe) & ".Xml"

                Try
                    File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF), _
                              RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC), True)

                Catch Err

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & _
                               " en el directorio " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC
                    sMensaje = sMensaje & vbNewLine & "(" & Err.Message.ToString & ")"
                    CNC_Generar = -2004
                    Exit Function

                End Try

                ' En el fichero copiado hay que cambiar el valor de los atributos FN y FG del fichero XML final

                CNC_Generar = CNC_Cambiar_Atributos_FN_FG(Datos_DLL.Unidad_Almacen & sDirectorio, sFichero_CNC, _
                                                          sTipoXml, sCopiarFic, sMensaje)

                ' The rewrite replaces the original type with the copy's type inside FN. A failed
                ' load or save returns -2005 or -2006 here, before the copy is published.
                If CNC_Generar <> 0 Then
                    Exit Function
                End If

                ' Guardar estos datos para el atributo Id del fichero XML
                strDatosEnvio.SiglasServicio = sCopiarFic
                ' strDatosEnvio was filled for the first file by the DG section; it is overwritten
                ' here so that the copy is described by its own type and name before it is
                ' published.
                strDatosEnvio.nbServicio = sFichero_CNC
                strDatosEnvio.SiglasServicioEnHeader = sCopiarFic
                strDatosEnvio.idCompe = Datos_Compe.idCompe
                strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
                strDatosEnvio.idTemp = Datos_Compe.Temporada
                strDatosEnvio.idDep = Datos_Compe.idDeporte
                ' Local and visitor ids stay 0, as in the DG section.
                strDatosEnvio.idLoc = 0
                strDatosEnvio.idVis = 0

                strDatosEnvio.FG = sFichero_CNC
                strDatosEnvio.FN = sFichero_CNC

                If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                    ' Unlike the first publish, a failure here records the code without an
                    ' immediate exit; the function ends right after anyway.
                    iErr = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC, sMensaje)

                    If iErr <> 0 Then
                        sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC & _
                                   " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                        CNC_Generar = iErr

                    End If

                Else

                    Try
                        File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC), _
                                  RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNC), True)

                    Catch Err

                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC & _
                                   " en el directorio " & Datos_DLL.Unidad_OnLine & sFichero_CNC
                        sMensaje = sMensaje & vbNewLine & "(" & Err.Message.ToString & ")"
                        CNC_Generar = -2003
                        Exit Function

                    End Try

                    ' Tiempo de final
                    iTiempoFin = My.Computer.Clock.TickCount
                    Debug.WriteLine("DURACIÓN " & sTipoXml & ": " & Trim(CStr((iTiempoFin - iTiempoIni) \ 1000)) & "." & String.Format("{0:000}", (iTiempoFin - iTiempoIni) Mod 1000))

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Writes the single DG element that opens the calendar: competition id, name, type and sport,
    ''' phase and round data from Datos_Jornada and next-date data. It then adds sport extras, file
    ''' names, the attributes from Get_Atributos_NFAS_NJOR_NGRU, division, a timestamp and external
    ''' ids. It then fills strDatosEnvio to describe this file. CNC_Buscar_Fase_Jornada and
    ''' sFichero_CNF must be set before it runs.
    ''' </summary>
    Public Sub CNC_Generar_Seccion_Datos_Generales(ByVal sTipo As String)

        sLinea = "<DG ID=" & Chr(34) & Trim(CStr(Datos_Compe.idCompe)) & Chr(34)
        ' ANSI_To_UTF8 is applied to free text such as names before it goes into an attribute
        ' value.
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)

        sLinea = sLinea & " TIP=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoCompe)) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(CStr(Datos_Compe.idDeporte)) & Chr(34)

        ' When nothing has been played yet, iFas is 0 and the next phase is shown instead; e.g.
        ' iFas 0 and iFasProx 2 give Fase="02".
        If Datos_Jornada.iFas = 0 Then
            sLinea = sLinea & " Fase=" & Chr(34) & String.Format("{0:00}", Datos_Jornada.iFasProx) & Chr(34)

        Else
            sLinea = sLinea & " Fase=" & Chr(34) & String.Format("{0:00}", Datos_Jornada.iFas) & Chr(34)

        End If

        ' ULT falls back to the next round only when no round has been played and a next one
        ' exists. iJor 0 with iJorProx 3 gives ULT="03", while iJor 0 with iJorProx 0 gives
        ' ULT="00".
        If Datos_Jornada.iJor = 0 And Datos_Jornada.iJorProx > 0 Then
            sLinea = sLinea & " ULT=" & Chr(34) & String.Format("{0:00}", Datos_Jornada.iJorProx) & Chr(34)
        Else
            sLinea = sLinea & " ULT=" & Chr(34) & String.Format("{0:00}", Datos_Jornada.iJor) & Chr(34)
        End If

        ' DSIG is the date chosen by Calcular_Fecha_Menos_2Dias as year-month-day digits, or empty
        ' when no date was chosen or the competition is of type 4.
        sLinea = sLinea & " DSIG=" & Chr(34) & Trim(Datos_Jornada.sFecProx) & Chr(34)

        sLinea = sLinea & " JSIG=" & Chr(34) & Format(Datos_Jornada.iJorProx, "00") & Chr(34)
        sLinea = sLinea & " FSIG=" & Chr(34) & Format(Datos_Jornada.iFasProx, "00") & Chr(34)

        Select Case Datos_Compe.idDeporte

            Case 9, 109 ' Deportes con Pruebas/Fases

                sLinea = sLinea & Get_Atributos_PETA_PGRAL()

            Case 12, 112, 212

                ' FDTO carries iFasDto, the lowest phase with a match in state 1. It is computed
                ' only for pelota competitions of types 2, 3, 6 and 11, and stays 0 otherwise.
                sLinea = sLinea & " FDTO=" & Chr(34) & Trim(CStr(Datos_Jornada.iFasDto)) & Chr(34)

        End Select

        ' FN and FG both start as this file's name; CNC_Cambiar_Atributos_FN_FG rewrites both in a
        ' copied file.
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_CNF) & Chr(34) & " FG=" & Chr(34) & Trim(sFichero_CNF) & Chr(34)

        sLinea = sLinea & Get_Atributos_NFAS_NJOR_NGRU()

        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoEquipo)) & Chr(34)

        Select Case Datos_Compe.idDeporte

            Case 11

                ' For sport 11, division 100 is written as DIV="1"; every other division is
                ' written as stored.
                If Datos_Compe.Division = 100 Then
                    sLinea = sLinea & " DIV=" & Chr(34) & "1" & Chr(34)
                Else
                    sLinea = sLinea & " DIV=" & Chr(34) & Trim(CStr(Datos_Compe.Division)) & Chr(34)
                End If

            Case Else
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(CStr(Datos_Compe.Division)) & Chr(34)

        End Select

        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        ' TS is the local time as fourteen digits, year through seconds, with no separators.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) & String.Format("{0:00}", dtAhora.Month) & String.Format("{0:00}", dtAhora.Day) & _
                                             String.Format("{0:00}", dtAhora.Hour) & String.Format("{0:00}", dtAhora.Minute) & String.Format("{0:00}", dtAhora.Second) & Chr(34)

        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(CStr(Datos_Compe.idSeasonElvitra)) & Chr(34)

        ' WIDCOMP is -1 whenever idCompeElvitra is not positive.
        If Datos_Compe.idCompeElvitra > 0 Then
            sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(CStr(Datos_Compe.idCompeElvitra)) & Chr(34)

        Else
            If Datos_Compe.idCompeSDAPI <> "" Then
                sLinea = sLinea & " WIDCOMP=" & Chr(34) & "-1" & Chr(34)

            Else
                sLinea = sLinea & " WIDCOMP=" & Chr(34) & "-1" & Chr(34)

            End If

        End If

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(CStr(Datos_Compe.idCompeUnico)) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(CStr(Datos_Compe.Temporada)) & Chr(34)

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' The send descriptor is refilled here, after ResetStrArchivoEnviar, with this file's type
        ' and name and the competition ids. CNC_Generar overwrites the same fields when it
        ' publishes a renamed copy.
        ResetStrArchivoEnviar()
        strDatosEnvio.SiglasServicio = sTipo
        strDatosEnvio.nbServicio = sFichero_CNF
        strDatosEnvio.SiglasServicioEnHeader = sTipo
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0

        strDatosEnvio.FG = sFichero_CNF
        strDatosEnvio.FN = sFichero_CNF


    End Sub

    ''' <summary>
    ''' Writes one Prb line per CalendarioPruebas row of the match in aRow, ordered by Orden,
    ''' between the match's Par opening and closing lines. The phase writer calls it only for
    ''' competition type 7 of sports 10, 11 and 111. If the query fails, the error is logged and no
    ''' Prb lines are written.
    ''' </summary>
    Public Sub CNC_Generar_Seccion_Pruebas(ByVal aRow As DataRow)

        Dim dt As DataTable
        Dim da As OdbcDataAdapter
        Dim iCon As Integer
        Dim sLineaAux As String = ""
        Dim Err As System.Exception
        Dim bExistePrueba As Boolean = False
        Dim z As Short

        ' Only sport 11 in division 100 checks for a -12 event on this match; when one exists, the
        ' -5 event is filtered out of the query below.
        If Datos_Compe.idDeporte = 11 And Datos_Compe.Division = 100 Then
            bExistePrueba = CheckIfExistePrueba(Datos_Compe.idCompe, CInt(aRow("idCal")), -12)
        End If

        sql = "SELECT * FROM CalendarioPruebas"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        ' The idCal comes from the match row. In SQL, ABS of a NULL idPruebaUnico is NULL and the
        ' comparison is not true, so those rows drop out, as do values of 100 or more in either
        ' sign.
        sql = sql & "   AND idCal   = " & Trim(CStr(aRow("idCal")))

        ' Porque a veces hay pruebas con idPruebaUnico = NULL
        sql = sql & "   AND ABS(idPruebaUnico) < 100"

        ' El -5 ya ha sido generado con anterioridad
        If bExistePrueba Then
            sql = sql & " AND idPruebaUnico <> -5"

        End If

        sql = sql & " ORDER BY Orden"

        dt = New DataTable

        Try
            da = New OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()

        Catch Err
            WriteLog(Err.ToString)
            Exit Sub

        End Try

        da = Nothing

        For iCon = 0 To dt.Rows.Count - 1

            ' z is the event number made positive, e.g. idPruebaUnico -2 gives z = 2; it indexes
            ' the second dimension of the motorcycle date, time and UTC arrays below.
            z = -1 * dt.Rows(iCon).Item("idPruebaUnico")

            Select Case Datos_Compe.idDeporte

                Case 11, 10, 111
                    ' For sports 11, 10 and 111 the Prb ID is the absolute idPruebaUnico; other
                    ' sports use idPrueba.
                    sLineaAux = "<Prb ID=" & Chr(34) & Trim(CStr(Math.Abs(dt.Rows(iCon).Item("idPruebaUnico")))) & Chr(34)

                Case Else
                    sLineaAux = "<Prb ID=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("idPrueba"))) & Chr(34)

            End Select

            sLineaAux = sLineaAux & " PDES=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(dt.Rows(iCon).Item("nbPrueba")))) & Chr(34)

            If Trim(CStr(dt.Rows(iCon).Item("Fecha"))) <> "" Then

                ' Fecha is stored as yyyymmdd text and is rewritten as dd-mm-yyyy by slicing
                ' characters 7-8, 5-6 and 1-4.
                sLineaAux = sLineaAux & " PFEC=" & Chr(34) & Mid(dt.Rows(iCon).Item("Fecha"), 7, 2) & "-" & Mid(dt.Rows(iCon).Item("Fecha"), 5, 2) & "-" & Mid(dt.Rows(iCon).Item("Fecha"), 1, 4) & Chr(34)

            Else
                sLineaAux = sLineaAux & " PFEC=" & Chr(34) & Chr(34)

            End If

            sLineaAux = sLineaAux & " PHOR=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("Hora"))) & Chr(34)
            sLineaAux = sLineaAux & " PCES=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("idEstado"))) & Chr(34)
            sLineaAux = sLineaAux & " ORDEN=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("Orden"))) & Chr(34)

            ' Los siguientes datos se sacan en el documento de salida de Calendarios con fecha UTC

            If Not IsDBNull(dt.Rows(iCon).Item("FechaUTC")) Then
                sLineaAux = sLineaAux & " TUTC=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(dt.Rows(iCon).Item("FechaUTC")))) & Chr(34)
            Else
                sLineaAux = sLineaAux & " TUTC=" & Chr(34) & Chr(34)

            End If

            If Not IsDBNull(dt.Rows(iCon).Item("DesUTC")) Then
                sLineaAux = sLineaAux & " DTL=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(dt.Rows(iCon).Item("DesUTC")))) & Chr(34)
            Else
                sLineaAux = sLineaAux & " DTL=" & Chr(34) & Chr(34)

            End If

            Select Case Datos_Compe.idDeporte

                Case 10 ' Motos

                    ' The Jornada of the parent match selects the first array index and z the
                    ' second.
                    sLineaAux = sLineaAux & " TFEC=" & Chr(34) & Trim(T_COMPE_MOTOS_FECHAS(CInt(aRow("Jornada")), z)) & Chr(34)
                    sLineaAux = sLineaAux & " THOR=" & Chr(34) & Trim(T_COMPE_MOTOS_HORARIO(CInt(aRow("Jornada")), z)) & Chr(34)
                    sLineaAux = sLineaAux & " TTUTC=" & Chr(34) & Trim(T_COMPE_MOTOS_UTC(CInt(aRow("Jornada")), z)) & Chr(34)

            End Select

            sLineaAux = sLineaAux & "></Prb>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLineaAux)

        Next

        dt = Nothing

    End Sub

    ''' <summary>
    ''' Writes the Fase, Jor and Par tree from CalendarioDavis. Under each tie it adds one Ptd line
    ''' per individual match from Calendario whose idCalDavis is that tie. The three nested loops
    ''' share the cursor iCon and depend on rows sorted by CodFase DESC, Grupo and Jornada, so a
    ''' change of phase, group or round closes the current element. A failed query logs the error
    ''' and returns with elements still open, which the tag-count check then reports.
    ''' </summary>
    Public Function CNC_Generar_Partidos_Copa_Davis(ByVal sTipoXml As String) As String

        Dim dtPart As DataTable
        Dim dtCopDav As DataTable
        Dim daPart As OdbcDataAdapter
        Dim daCopDav As OdbcDataAdapter
        Dim iCon As Integer
        Dim iCon2 As Integer
        Dim iCodFase As Short
        Dim iJornada As Short
        Dim sGrupo As String
        Dim sGrupoAux As String
        Dim Err As System.Exception

        CNC_Generar_Partidos_Copa_Davis = ""

        sql = CNC_Query_Calendario(sTipoXml, "CalendarioDavis")

        dtPart = New DataTable

        Try
            daPart = New OdbcDataAdapter(sql, odbcMysql)
            daPart.Fill(dtPart)
            daPart.Dispose()

        Catch Err
            WriteLog(Err.ToString)
            Exit Function

        End Try

        daPart = Nothing

        iCon = 0

        Do While iCon < dtPart.Rows.Count

            ' The outer loop opens one Fase per run of rows with the same CodFase and group; an
            ' empty group or "Z" is written as GR=" ".
            iCodFase = dtPart.Rows(iCon).Item("CodFase")
            sGrupo = Trim(dtPart.Rows(iCon).Item("Grupo"))

            Select Case sGrupo

                Case "", "Z"
                    sLinea = "<Fase ID=" & Chr(34) & String.Format("{0:00}", dtPart.Rows(iCon).Item("CodFase")) & Chr(34) & " GR= " & Chr(34) & " " & Chr(34) & ">"

                Case Else
                    sLinea = "<Fase ID=" & Chr(34) & String.Format("{0:00}", dtPart.Rows(iCon).Item("CodFase")) & Chr(34) & " GR= " & Chr(34) & Trim(dtPart.Rows(iCon).Item("Grupo")) & Chr(34) & ">"

            End Select

            streamWriter.WriteLine(vbTab & sLinea)   ' Fase

            sGrupoAux = sGrupo

            ' The middle loop opens a Jor per round while phase and group stay the same; sGrupoAux
            ' holds the group of the current row and is updated after each Par.
            Do While iCon < dtPart.Rows.Count AndAlso (sGrupo = Trim(sGrupoAux) And iCodFase = dtPart.Rows(iCon).Item("CodFase"))

                iJornada = dtPart.Rows(iCon).Item("Jornada")

                sLinea = "<Jor ID=" & Chr(34) & String.Format("{0:00}", iJornada) & Chr(34)
                sLinea = sLinea & Get_Atributos_FEC_PAR(iJornada, dtPart.Rows(iCon).Item("CodFase"), sGrupo, "")
                sLinea = sLinea & ">"

                streamWriter.WriteLine(vbTab & vbTab & sLinea) ' Jornada

                ' The inner loop writes the ties of one round. It leaves explicitly at the last
                ' row because this condition reads Rows(iCon) without a count check.
                Do While iJornada = dtPart.Rows(iCon).Item("Jornada") And _
                         Trim(sGrupo) = Trim(sGrupoAux) And _
                         dtPart.Rows(iCon).Item("CodFase") = iCodFase

                    sLinea = "<Par ID=" & Chr(34) & Trim(CStr(dtPart.Rows(iCon).Item("IdCal"))) & Chr(34)
                    ' CNC_Generar_Seccion_Partido returns attributes ending in " >", so the Par
                    ' element stays open for its Ptd children and is closed after them.
                    sLinea = sLinea & CNC_Generar_Seccion_Partido(dtPart.Rows(iCon), sTipoXml)

                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                    ' Eventos de Copa Davis: Havrá que grabar los partidos individuales del evento, si los hay

                    sql = CNC_Query_Calendario_Partidos_Davis(CInt(dtPart.Rows(iCon).Item("idCal")))

                    ' One extra query runs per tie on the shared connection; an empty result
                    ' leaves the Par without children.
                    dtCopDav = New DataTable

                    Try
                        daCopDav = New OdbcDataAdapter(sql, odbcMysql)
                        daCopDav.Fill(dtCopDav)
                        daCopDav.Dispose()

                    Catch Err
                        WriteLog(Err.ToString)
                        Exit Function

                    End Try

                    daCopDav = Nothing

                    For iCon2 = 0 To dtCopDav.Rows.Count - 1

                        sLinea = "<Ptd ID=" & Chr(34) & Trim(CStr(dtCopDav.Rows(iCon2).Item("IdCal"))) & Chr(34)
                        sLinea = sLinea & CNC_Generar_Seccion_Partido(dtCopDav.Rows(iCon2), sTipoXml)
                        ' Ptd lines have no children, so each is closed on its own line.
                        sLinea = sLinea & "</Ptd>"

                        streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

                    Next

                    dtCopDav = Nothing
                    sLinea = "</Par>"

                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                    iCon = iCon + 1

                    If iCon >= dtPart.Rows.Count Then Exit Do

                    sGrupoAux = dtPart.Rows(iCon).Item("Grupo")

                Loop

                streamWriter.WriteLine(vbTab & vbTab & "</Jor>") ' Jornada

            Loop

            streamWriter.WriteLine(vbTab & "</Fase>") ' Fase

        Loop

        CNC_Generar_Partidos_Copa_Davis = ""

    End Function

    ''' <summary>
    ''' Writes phases, rounds and matches in a single pass over the calendar rows, closing and
    ''' opening Fase and Jor whenever CodFase, Grupo or Jornada changes. It relies on the ORDER BY
    ''' from CNC_Query_Calendario to keep equal keys adjacent; unsorted rows would repeat elements.
    ''' It returns an empty string in every case.
    ''' </summary>
    Public Function CNC_Generar_Partidos_Ligas_Eliminatorias(ByVal sTipoXml As String) As String

        Dim iCodFase As Short
        Dim iJornada As Short
        Dim sGrupo As String
        Dim iCon As Integer
        Dim dt As DataTable
        Dim da As OdbcDataAdapter
        Dim Err As System.Exception
        Dim sMinutoPrProx As String

        CNC_Generar_Partidos_Ligas_Eliminatorias = ""

        sql = CNC_Query_Calendario(sTipoXml, "Calendario")

        dt = New DataTable

        Try
            da = New OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()

        Catch Err
            WriteLog(Err.ToString)
            Exit Function

        End Try

        da = Nothing

        ' These values mark that nothing is open yet, so the first row opens its Fase and Jor as
        ' long as its CodFase and Jornada are not -1.
        iCodFase = -1
        iJornada = -1
        sGrupo = "-1"

        For iCon = 0 To dt.Rows.Count() - 1

            ' Groups are compared trimmed, so "A" and "A " belong to the same phase element.
            If iCodFase <> dt.Rows(iCon).Item("CodFase") Or Trim(sGrupo) <> Trim(dt.Rows(iCon).Item("Grupo")) Then

                ' A phase or group change closes both the open round and the open phase, except
                ' before the first phase.
                If iCodFase <> -1 Then

                    streamWriter.WriteLine(vbTab & "</Jor>")    ' Jornada
                    streamWriter.WriteLine(vbTab & "</Fase>") ' Fase

                End If

                ' Called once per phase change, before Datos_JOR is read here for DES and TFAS and
                ' by CNC_Generar_Seccion_Partido, where idTipoFas 6 adds play-off victory
                ' attributes.
                Call Get_Sacar_Tipo_de_Fase(dt.Rows(iCon).Item("CodFase"))

                Select Case Datos_Compe.idTipoCompe

                    Case 1, 4, 7, 8

                        sLinea = "<Fase ID=" & Chr(34) & String.Format("{0:00}", dt.Rows(iCon).Item("CodFase")) & Chr(34) & ">"

                    Case 2, 6, 11

                        Select Case dt.Rows(iCon).Item("Grupo")
                            Case "", "Z"
                                sLinea = "<Fase ID=" & Chr(34) & String.Format("{0:00}", dt.Rows(iCon).Item("CodFase")) & Chr(34) & " GR= " & Chr(34) & " " & Chr(34)
                            Case Else
                                sLinea = "<Fase ID=" & Chr(34) & String.Format("{0:00}", dt.Rows(iCon).Item("CodFase")) & Chr(34) & " GR= " & Chr(34) & Trim(dt.Rows(iCon).Item("Grupo")) & Chr(34)
                        End Select

                        If Trim(Datos_JOR.nbFase) <> "" Then
                            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Datos_JOR.nbFase) & Chr(34)
                        End If

                        sLinea = sLinea & " TFAS=" & Chr(34) & Trim(CStr(Datos_JOR.idTipoFas)) & Chr(34)
                        sLinea = sLinea & ">"

                End Select


                streamWriter.WriteLine(vbTab & sLinea)   ' Fase

                ' Resetting makes the first row of a new phase always open a Jor, even when its
                ' round number equals the last round of the previous phase.
                iJornada = -1

            End If

            If iJornada <> dt.Rows(iCon).Item("Jornada") Then

                ' Within a phase, a round change closes only the previous Jor.
                If iJornada <> -1 Then
                    streamWriter.WriteLine(vbTab & vbTab & "</Jor>") ' Jornada
                End If

                ' Sacar la forma de acceso de la jornada al ficehro XML: FECHA o PARTIDO, 
                ' la fase debe ser la misma y el grupo tiene que ser distinto de Z

                sLinea = "<Jor ID=" & Chr(34) & String.Format("{0:00}", dt.Rows(iCon).Item("Jornada")) & Chr(34)
                sLinea = sLinea & Get_Atributos_FEC_PAR(dt.Rows(iCon).Item("Jornada"), dt.Rows(iCon).Item("CodFase"), dt.Rows(iCon).Item("Grupo"), dt.Rows(iCon).Item("Fecha"))

                Select Case Datos_Compe.idTipoCompe

                    Case 7

                        Select Case Datos_Compe.idDeporte

                            Case 11, 111, 10
                                ' For type 7 with sports 11, 111 and 10, IDGP and NBGP reuse the
                                ' local side id and name of the round's first row.
                                sLinea = sLinea & " IDGP=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("idLoc"))) & Chr(34)
                                sLinea = sLinea & " NBGP=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("nbLoc"))) & Chr(34)

                        End Select

                End Select

                sLinea = sLinea & ">"

                streamWriter.WriteLine(vbTab & vbTab & sLinea)  ' Jornada

            End If

            sLinea = "<Par ID=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("IdCal"))) & Chr(34)
            sLinea = sLinea & CNC_Generar_Seccion_Partido(dt.Rows(iCon), sTipoXml)
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

            Select Case Datos_Compe.idTipoCompe

                Case 7

                    Select Case Datos_Compe.idDeporte

                        Case 11, 111, 10

                            ' Hay que grabar 1, 2 o 3 pruebas, en PruebasGolf
                            Call CNC_Generar_Seccion_Pruebas(dt.Rows(iCon))

                    End Select

            End Select

            ' Par is closed on its own line so the Prb lines written in between sit inside it.
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Par>")

            ' The keys of the row just written are kept for the change tests on the next row.
            iCodFase = dt.Rows(iCon).Item("CodFase")
            sGrupo = dt.Rows(iCon).Item("Grupo")
            iJornada = dt.Rows(iCon).Item("Jornada")

            sMinutoPrProx = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                            String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        Next

        ' The last round and phase are closed after the loop. With no rows these closing tags are
        ' written with nothing open, and the tag-count check in CNC_Generar reports the
        ' difference.
        streamWriter.WriteLine(vbTab & vbTab & "</Jor>")   ' Jornada
        streamWriter.WriteLine(vbTab & "</Fase>")          ' Fase

        dt = Nothing

        CNC_Generar_Partidos_Ligas_Eliminatorias = ""

    End Function

    ''' <summary>
    ''' Builds the attribute text of one match, placed after its ID, and ends it with " &gt;" so the
    ''' caller can add children and close the element. It reads team data, referees and play-off
    ''' victories from shared state and calls helpers for the result, comment, country and code
    ''' attributes. As side effects it resets Datos_Arbitros and sets Str_Datos_Equipo_Loc and
    ''' Str_Datos_Equipo_Vis. aRow must carry every column the calendar queries return.
    ''' </summary>
    Function CNC_Generar_Seccion_Partido(ByVal aRow As DataRow, ByVal sTipoXml As String) As String

        Dim iCon, j As Short
        Dim sLinea, sLineaAux, sLineaAux2 As String
        Dim sVictoriasLoc, sVictoriasVis As String
        Dim sNombrePartido, sCodigoPartidoElvitra As String
        Dim sPTO1, sPTO2, sPTO3, sPTO4 As String
        Dim sTipoCompe As String
        Dim Ex As System.Exception

        ' Componer línea XML, pata partido a eliminar (AE) o insertar (PT)

        sPTO1 = "0"
        sPTO2 = "0"
        sPTO3 = "0"
        sPTO4 = "0"

        sCodigoPartidoElvitra = ""
        sLineaAux2 = ""

        CNC_Generar_Seccion_Partido = ""

        sLinea = ""
        sLineaAux = ""

        ' PRB="S" marks matches that get Prb children: the same competition type and sports the
        ' phase writer uses for CNC_Generar_Seccion_Pruebas.
        If Datos_Compe.idTipoCompe = 7 Then
            Select Case Datos_Compe.idDeporte
                Case 11, 111, 10 : sLinea = sLinea & " PRB=" & Chr(34) & "S" & Chr(34)
            End Select
        End If

        ' These records come from the team data prepared in CNC_Preparar, and their abbreviation
        ' feeds CORL and CORV below.
        Str_Datos_Equipo_Loc = Get_Array_Datos_Equipos(CInt(aRow("idLoc")))
        Str_Datos_Equipo_Vis = Get_Array_Datos_Equipos(CInt(aRow("idVis")))

        ' A positive idEquipoLoc marks a pair: codes come from the team ids, and the names join
        ' both players with " # ". Otherwise the individual ids and names are used. Codes are
        ' zero-padded to four digits, e.g. 7 gives 0007.
        If aRow("idEquipoLoc") > 0 Then

            sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipoLoc")) & Chr(34)
            sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipoVis")) & Chr(34)

            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbLoc"))) & " # " & ANSI_To_UTF8(Trim(aRow("nbLoc2"))) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbVis"))) & " # " & ANSI_To_UTF8(Trim(aRow("nbVis2"))) & Chr(34)

        Else

            sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:0000}", aRow("idLoc")) & Chr(34)
            sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:0000}", aRow("idVis")) & Chr(34)

            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbLoc"))) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbVis"))) & Chr(34)

        End If

        sLinea = sLinea & Get_Atributos_Resultado(aRow, sTipoXml)

        ' Fecha is converted from year-month-day to day-month-year; an empty date gives FEC="".
        If Trim(CStr(aRow("Fecha"))) = "" Then
            sLinea = sLinea & " FEC=" & Chr(34) & Chr(34)
        Else
            sLinea = sLinea & " FEC=" & Chr(34) & Formatear_Fechas(aRow("Fecha"), "AMD", "D-M-A") & Chr(34)
        End If

        ' A missing time is written as a single space, not as an empty value.
        If IsDBNull(aRow("Hora")) Then
            sLinea = sLinea & " HOR=" & Chr(34) & " " & Chr(34)
        Else
            sLinea = sLinea & " HOR=" & Chr(34) & Trim(aRow("Hora")) & Chr(34)
        End If

        sLinea = sLinea & " CES=" & Chr(34) & Trim(aRow("idEstado")) & Chr(34)

        ' ReDim with upper bound 3 creates four fresh slots, 0 to 3, so referees of the previous
        ' match never carry over. Slot 0 feeds ARB and NAR; slots 1 to 3 feed ARB1 to ARB3.
        ReDim Datos_Arbitros(3)

        ' idArbitro comes from the first-order referee join and is 0 when there is none, in which
        ' case no lookup is made.
        If aRow("idArbitro") > 0 Then
            Get_Arbitros_Partido(aRow("idCal"))

        Else
            Datos_Arbitros(0).idArbitro = 0
            Datos_Arbitros(0).nbArbitro = ""

        End If

        sLinea = sLinea & " ARB=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & Chr(34)
        sLinea = sLinea & " EST=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEstadio"))) & Chr(34)

        sLinea = sLinea & " NAR=" & Chr(34) & Trim(CStr(Datos_Arbitros(0).idArbitro)) & Chr(34)
        sLinea = sLinea & " NES=" & Chr(34) & Trim(CStr(aRow("idEstadio"))) & Chr(34)

        sLinea = sLinea & Get_Atributos_CON1(aRow, sTipoXml)   ' Atributos: CON1, TXT1 y CONG
        sLinea = sLinea & Get_Atributos_CON2_CONG(aRow)        ' Atributos: CON2 y CONG
        sLinea = sLinea & Get_Atributos_CON3_CON4(aRow)
        sLinea = sLinea & Get_Atributos_CONP(aRow)

        ' TV names the channel only when idTV is non-zero; CTV always carries the raw id.
        If aRow("idTV") <> 0 Then
            sLinea = sLinea & " TV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbTV"))) & Chr(34)
        Else
            sLinea = sLinea & " TV=" & Chr(34) & Chr(34)
        End If

        sLinea = sLinea & " CTV=" & Chr(34) & Trim(CStr(aRow("idTV"))) & Chr(34)

        Select Case Datos_Compe.idDeporte

            Case 9, 109, 11, 111
                ' Atributos: PTO1, PTO2 y PTO3 (ganador de [carrera,slalon,concurso, cross]

                sLinea = sLinea & CNC_Ganador_Pruebas(aRow("Jornada"), 1)
                sLinea = sLinea & CNC_Ganador_Pruebas(aRow("Jornada"), 2)
                sLinea = sLinea & CNC_Ganador_Pruebas(aRow("Jornada"), 3)

            ' For sport 10 the three winner attributes are filled only when the race state is 7;
            ' any other state writes all six attributes empty.
            Case 10

                If aRow("idEstado") = 7 Then
                    ' Atributos: PTO1, PTO2 y PTO3 (ganador de [carrera,slalon,concurso, cross]

                    sLinea = sLinea & CNC_GANADOR_MOTOS(aRow("Jornada"), 1)
                    sLinea = sLinea & CNC_GANADOR_MOTOS(aRow("Jornada"), 2)
                    sLinea = sLinea & CNC_GANADOR_MOTOS(aRow("Jornada"), 3)

                Else
                    sLinea = sLinea & " PTO1=" & Chr(34) & Chr(34) & " IDPTO1=" & Chr(34) & Chr(34)
                    sLinea = sLinea & " PTO2=" & Chr(34) & Chr(34) & " IDPTO2=" & Chr(34) & Chr(34)
                    sLinea = sLinea & " PTO3=" & Chr(34) & Chr(34) & " IDPTO3=" & Chr(34) & Chr(34)

                End If

        End Select

        sLinea = sLinea & " CON8=" & Chr(34) & Trim(aRow("PuestoFinal")) & Chr(34)

        If Not IsDBNull(aRow("Orden")) Then
            sLinea = sLinea & " OR=" & Chr(34) & Trim(aRow("Orden")) & Chr(34)
        Else
            sLinea = sLinea & " OR=" & Chr(34) & "0" & Chr(34)
        End If

        ' MIN is added only for sports 3 and 103, empty when Minuto is null.
        Select Case Datos_Compe.idDeporte
            Case 3, 103
                If Not IsDBNull(aRow("Minuto")) Then
                    sLinea = sLinea & " MIN=" & Chr(34) & Trim(aRow("Minuto")) & Chr(34)
                Else
                    sLinea = sLinea & " MIN=" & Chr(34) & Chr(34)
                End If
        End Select

        Select Case Datos_Compe.idDeporte

            Case 12, 112, 212

                ' Pelota codes are player abbreviations joined by "#". Division 2 always uses both
                ' players of each side. Other divisions use both only for pairs (idEquipoLoc > 0)
                ' and the single player otherwise.
                If Datos_Compe.Division = 2 Then
                    Str_Datos_Equipo_Loc.abrEquipo = Get_Abr_Jugador(aRow("idLoc")) & "#" & Get_Abr_Jugador(aRow("idLoc2"))
                    Str_Datos_Equipo_Vis.abrEquipo = Get_Abr_Jugador(aRow("idVis")) & "#" & Get_Abr_Jugador(aRow("idVis2"))

                Else

                    If aRow("idEquipoLoc") > 0 Then
                        Str_Datos_Equipo_Loc.abrEquipo = Get_Abr_Jugador(aRow("idLoc")) & "#" & Get_Abr_Jugador(aRow("idLoc2"))
                        Str_Datos_Equipo_Vis.abrEquipo = Get_Abr_Jugador(aRow("idVis")) & "#" & Get_Abr_Jugador(aRow("idVis2"))

                    Else
                        Str_Datos_Equipo_Loc.abrEquipo = Get_Abr_Jugador(aRow("idLoc"))
                        Str_Datos_Equipo_Vis.abrEquipo = Get_Abr_Jugador(aRow("idVis"))

                    End If

                End If

                sLinea = sLinea & " CORL=" & Chr(34) & ANSI_To_UTF8(Str_Datos_Equipo_Loc.abrEquipo) & Chr(34)
                sLinea = sLinea & " CORV=" & Chr(34) & ANSI_To_UTF8(Str_Datos_Equipo_Vis.abrEquipo) & Chr(34)

            ' These sports write empty codes, while all remaining sports take the team
            ' abbreviation from the team data.
            Case 19, 119, 219, 72, 172, 272
                    sLinea = sLinea & " CORL=" & Chr(34) & Chr(34)
                    sLinea = sLinea & " CORV=" & Chr(34) & Chr(34)

            Case Else
                sLinea = sLinea & " CORL=" & Chr(34) & ANSI_To_UTF8(Str_Datos_Equipo_Loc.abrEquipo) & Chr(34)
                sLinea = sLinea & " CORV=" & Chr(34) & ANSI_To_UTF8(Str_Datos_Equipo_Vis.abrEquipo) & Chr(34)

        End Select

        ' Writes ARB1 to ARB3 and NAR1 to NAR3 from slots 1 to 3 of Datos_Arbitros.
        For iCon = 1 To 3

            sLinea = sLinea & " ARB" & iCon.ToString & "=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(iCon).nbArbitro) & Chr(34)
            sLinea = sLinea & " NAR" & iCon.ToString & "=" & Chr(34) & Trim(CStr(Datos_Arbitros(iCon).idArbitro)) & Chr(34)

        Next

        ' DM slices day and month from the yyyymmdd text, characters 7-8 and 5-6 joined by "-".
        sLinea = sLinea & " DM=" & Chr(34) & Mid(aRow("Fecha"), 7, 2) & "-" & Mid(aRow("Fecha"), 5, 2) & Chr(34)

        If Trim(CStr(aRow("Fecha"))) <> "" Then

            Try
                ' Weekday with Monday as first day returns 1 for Monday through 7 for Sunday. A
                ' date that CDate cannot parse gives DS="0" through the Catch, as does an empty
                ' date in the Else.
                j = Weekday(CDate(Mid(aRow("Fecha"), 7, 2) & "/" & Mid(aRow("Fecha"), 5, 2) & "/" & Mid(aRow("Fecha"), 1, 4)), FirstDayOfWeek.Monday)
                sLinea = sLinea & " DS=" & Chr(34) & Trim(CStr(j)) & Chr(34)
            Catch Ex
                sLinea = sLinea & " DS=" & Chr(34) & "0" & Chr(34)

            End Try

        Else
            sLinea = sLinea & " DS=" & Chr(34) & "0" & Chr(34)

        End If

        sLinea = sLinea & Get_Atributos_PAISL_PAISV(aRow)

        ' GSDirecto selects GD and GDN: 0 gives 0/0, 1 gives 1/0, 2 gives 0/0 and 3 gives 1/1. CP
        ' holds the code from GetCodigoPartido, except for 0, where it needs a positive GsFicha.
        ' Values outside 0 to 3 add none of the three attributes.
        Select Case aRow("GSDirecto")

            Case 0

                sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)

                If aRow("GsFicha") > 0 Then
                    sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, aRow) & Chr(34)
                Else
                    sLinea = sLinea & " CP=" & Chr(34) & Chr(34)

                End If

            Case 1

                sLinea = sLinea & " GD=" & Chr(34) & "1" & Chr(34)
                sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, aRow) & Chr(34)

            Case 2

                sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, aRow) & Chr(34)

            Case 3

                sLinea = sLinea & " GD=" & Chr(34) & "1" & Chr(34)
                sLinea = sLinea & " GDN=" & Chr(34) & "1" & Chr(34)
                sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, aRow) & Chr(34)

        End Select

        If Err.Number <> 0 Then

            sLinea = sLinea & " GF=" & Chr(34) & "0" & Chr(34)

        Else
            sLinea = sLinea & " GF=" & Chr(34) & Trim(CStr(aRow("GsFicha"))) & Chr(34)

        End If


        ' Los siguientes datos se sacan en el documento de salida de Calendarios con fecha UTC

        If Not IsDBNull(aRow("FechaUTC")) Then
            sLinea = sLinea & " TUTC=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(aRow("FechaUTC")))) & Chr(34)
        Else
            sLinea = sLinea & " TUTC=" & Chr(34) & Chr(34)

        End If

        If Not IsDBNull(aRow("DesUTC")) Then
            sLinea = sLinea & " DTL=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(aRow("DesUTC")))) & Chr(34)

        Else
            sLinea = sLinea & " DTL=" & Chr(34) & Chr(34)

        End If

        ' idsTelevisiones is wrapped in separators and both ends are dropped: ",3,7," becomes
        ' "3,7", and the ",," default the query gives when no TV matches becomes empty.
        sLinea = sLinea & " CTVS=" & Chr(34) & Mid(Trim(aRow("idsTelevisiones")), 2, Len(aRow("idsTelevisiones")) - 2) & Chr(34)

        If Not IsDBNull(aRow("NombrePartido")) Then
            sLinea = sLinea & " NBP=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("NombrePartido"))) & Chr(34)
        Else
            sLinea = sLinea & " NBP=" & Chr(34) & Chr(34)
        End If

        sVictoriasLoc = ""

        ' Play-off victories reuse the shared sVictorias_PlayOff text, with PL= and PV= renamed to
        ' VICL= and VICV=. They are added for competition type 6 or, in other types, when the
        ' current phase type in Datos_JOR is 6.
        Select Case Datos_Compe.idTipoCompe

            Case 6

                sVictoriasLoc = Replace(sVictorias_PlayOff, "PL=", "VICL=")
                sVictoriasLoc = Replace(sVictoriasLoc, "PV=", "VICV=")

                sLinea = sLinea & sVictoriasLoc

            Case Else

                Select Case Datos_JOR.idTipoFas

                    Case 6
                        sVictoriasLoc = Replace(sVictorias_PlayOff, "PL=", "VICL=")
                        sVictoriasLoc = Replace(sVictoriasLoc, "PV=", "VICV=")

                        sLinea = sLinea & sVictoriasLoc

                End Select

        End Select

        ' WIDPAR is idCalElvitra when positive, otherwise -1.
        If Not IsDBNull(aRow("idCalElvitra")) Then

            If aRow("idCalElvitra") > 0 Then
                sLinea = sLinea & " WIDPAR=" & Chr(34) & Trim(aRow("idCalElvitra")) & Chr(34)

            Else

                Try
                    If Trim(CStr(aRow("idCalSDAPI"))) <> "" Then
                        sLinea = sLinea & " WIDPAR=" & Chr(34) & "-1" & Chr(34)
                    Else
                        sLinea = sLinea & " WIDPAR=" & Chr(34) & "-1" & Chr(34)
                    End If

                Catch Ex

                End Try

            End If

        Else
            sLinea = sLinea & " WIDPAR=" & Chr(34) & "-1" & Chr(34)

        End If

        sLinea = sLinea & " >"

        CNC_Generar_Seccion_Partido = sLinea

    End Function

    ''' <summary>
    ''' Returns the SELECT for all calendar rows of the current competition from sTabla (Calendario
    ''' or CalendarioDavis), joined with stadium name, TV name, TV id list and first referee. The
    ''' row order it sets is what both match writers rely on to detect phase, group and round
    ''' changes.
    ''' </summary>
    Public Function CNC_Query_Calendario(sTipoXml As String, ByVal sTabla As String) As String

        Dim bElvitraEstados As Boolean = False
        Dim sConsulta As String = ""

        sConsulta = "SELECT CAL.*"

        Select Case Datos_Compe.idDeporte

            ' For sports 9 and 109 the stadium id points to a ConceptosDeportes entry of type 11
            ' instead of Estadios. Id 0 always gives an empty name, and a missing row also gives
            ' an empty name through IFNULL.
            Case 9, 109 ' Deportes con Pruebas/Fases

                sConsulta = sConsulta & ", CASE CAL.idEstadio "
                sConsulta = sConsulta & "    WHEN 0 THEN ''"
                sConsulta = sConsulta & "    ELSE   IFNULL(CON.nbConcepto,'') "
                sConsulta = sConsulta & "  END as nbEstadio"

            Case Else

                sConsulta = sConsulta & ", CASE CAL.idEstadio "
                sConsulta = sConsulta & "    WHEN 0 THEN ''"
                sConsulta = sConsulta & "    ELSE   IFNULL(EST.nbEstadio,'') "
                sConsulta = sConsulta & "  END as nbEstadio"


        End Select

        ' IFNULL defaults keep these columns filled when no TV or referee row matches: an empty
        ' name, ",," for the id list, and 0 for the referee id that CNC_Generar_Seccion_Partido
        ' tests.
        sConsulta = sConsulta & ", IFNULL(TV.nbTV,'')            as nbTV"
        sConsulta = sConsulta & ", IFNULL(TV.idsTelevisiones,',,') as idsTelevisiones"
        sConsulta = sConsulta & ", IFNULL(ARB.idArbitro,0)       as idArbitro"

        sConsulta = sConsulta & "  FROM " & sTabla & " CAL"

        Select Case Datos_Compe.idDeporte

            Case 9, 109 ' Deportes con Pruebas/Fases

                sConsulta = sConsulta & " LEFT OUTER JOIN ConceptosDeportes CON ON CON.idDeporte  = " & Trim(CStr(Datos_Compe.idDeporte))
                sConsulta = sConsulta & "                                      AND CON.idTipo      = 11"
                sConsulta = sConsulta & "                                      AND CON.idConcepto  = CAL.idEstadio"

            Case Else

                sConsulta = sConsulta & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"

        End Select

        ' Only TV rows of class 1 and category 1 are joined; any other TV row leaves the TV
        ' columns null.
        sConsulta = sConsulta & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
        sConsulta = sConsulta & "                                 AND TV.idClase = " & Trim(CStr(1))
        sConsulta = sConsulta & "                                 AND TV.idCategoria = " & Trim(CStr(1))

        ' Only the referee with idOrden 1 is joined for each match.
        sConsulta = sConsulta & " LEFT OUTER JOIN CalendarioArbitros ARB  ON ARB.idCompe = CAL.idCompe"
        sConsulta = sConsulta & "                                        AND ARB.idCal   = CAL.idCal"
        sConsulta = sConsulta & "                                        AND ARB.idOrden = 1"
        sql = sql & "  FROM CalendarioArbitros CAL"

        sConsulta = sConsulta & " WHERE CAL.idCompe = " & Datos_Compe.idCompe.ToString

        Select Case Datos_Compe.idDeporte

            Case 9, 109 ' Deportes con Pruebas/Fases

            Case Else
                ' Rows in state 100 are left out here and listed separately as AE entries by
                ' CNC_Generar_Partidos_Cancelados; sports 9 and 109 keep them.
                sConsulta = sConsulta & "   AND idEstado <> 100 "

        End Select

        Select Case sTipoXml

            Case "CNC", "CND", "CDV"

            Case "CNF"

                ' CNF files take only rows with non-negative idLoc and idVis, the same condition
                ' CNC_Preparar uses when flagging rows as sent.
                sConsulta = sConsulta & " AND idLoc >= 0"
                sConsulta = sConsulta & " AND idVis >= 0 "

        End Select

        Select Case Datos_Compe.idTipoCompe

            Case 11
                Select Case sTipoXml

                    Case "CNF", "CNC"

                        Select Case Datos_Compe.Division
                            Case 1
                        End Select

                End Select

        End Select

        Select Case Datos_Compe.idDeporte

            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                ' Both branches sort by phase descending, then group, round, order, final
                ' position, date, time and idCal, so the highest CodFase is written first.
                sConsulta = sConsulta & " ORDER BY CodFase DESC, Grupo, Jornada, Orden, PuestoFinal, Fecha, Hora, idCal"

            Case Else
                sConsulta = sConsulta & " ORDER BY CodFase DESC, Grupo, Jornada, Orden, PuestoFinal, Fecha, Hora, idCal"

        End Select

        CNC_Query_Calendario = sConsulta

    End Function

    ''' <summary>
    ''' Returns the SELECT for the individual matches of one tie. These are Calendario rows of the
    ''' current competition whose idCalDavis is the tie's id, excluding state 100. They carry the
    ''' same stadium, TV and referee columns as the main query so CNC_Generar_Seccion_Partido can
    ''' format them, ordered by Orden, then date and time.
    ''' </summary>
    Public Function CNC_Query_Calendario_Partidos_Davis(ByVal idCalDavis As Integer) As String

        ' Consulta de la Copa Davis

        Dim bElvitraEstados As Boolean = False
        Dim sConsulta As String = ""

        sConsulta = "SELECT CAL.*"

        sConsulta = sConsulta & ", CASE CAL.idEstadio "
        sConsulta = sConsulta & "    WHEN 0 THEN ''"
        sConsulta = sConsulta & "    ELSE   IFNULL(EST.nbEstadio,'') "
        sConsulta = sConsulta & "  END as nbEstadio"

        sConsulta = sConsulta & ", IFNULL(TV.nbTV,'')       as nbTV"
        sConsulta = sConsulta & ", IFNULL(TV.idsTelevisiones,',,')       as idsTelevisiones"
        sConsulta = sConsulta & ", IFNULL(ARB.idArbitro,0)       as idArbitro"

        sConsulta = sConsulta & "  FROM Calendario CAL"

        sConsulta = sConsulta & " LEFT OUTER JOIN Estadios     EST ON CAL.idEstadio = EST.idEstadio"
        sConsulta = sConsulta & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
        sConsulta = sConsulta & "                                 AND TV.idClase = " & Trim(CStr(1))
        sConsulta = sConsulta & "                                 AND TV.idCategoria = " & Trim(CStr(1))

        sConsulta = sConsulta & " LEFT OUTER JOIN CalendarioArbitros ARB  ON ARB.idCompe = CAL.idCompe"
        sConsulta = sConsulta & "                                        AND ARB.idCal   = CAL.idCal"
        sConsulta = sConsulta & "                                        AND ARB.idOrden = 1"

        sConsulta = sConsulta & " WHERE CAL.idCompe = " & Datos_Compe.idCompe.ToString
        sConsulta = sConsulta & "   AND idEstado <> 100 "
        sConsulta = sConsulta & "   AND idCalDavis = " & idCalDavis.ToString
        sConsulta = sConsulta & " AND (TV.idClase = 1 OR TV.idTV IS NULL)"

        sConsulta = sConsulta & " ORDER BY Orden, Fecha, Hora"

        CNC_Query_Calendario_Partidos_Davis = sConsulta

    End Function

    ''' <summary>
    ''' Fills Datos_Jornada with the last played round and phase and the next round, phase and
    ''' reference date. For pelota competitions of some types it also stores the lowest phase
    ''' holding a state-1 match. The queries run in order, and the second takes the first one's date
    ''' as its parameter. A failed query is logged and leaves the later fields as reset.
    ''' </summary>
    Public Sub CNC_Buscar_Fase_Jornada(ByVal iCompe As Integer)

        Dim dtFasePro As DataTable
        Dim daFasePro As OdbcDataAdapter
        Dim sFechaIni As String = ""
        Dim sFechaFin As String = ""
        Dim Err As System.Exception

        ' Hay algunas competiciones en las que hay jornadas de partidos que se han jugado en fechas posteriores.
        ' Ejemplo: Selecciones autonómicas (Euskadi, Madrid, ...) parais Campeonato de España juvenil y alevín

        ' Primero buscar la última JORNADA y luego la última FASE
        ' La jornada y la fase pueden ser diferentes

        Datos_Jornada.iFas = 0
        ' Every field is reset first, so values from an earlier competition never reach this one's
        ' DG section.
        Datos_Jornada.iFasDto = 0
        Datos_Jornada.iFasProx = 0
        Datos_Jornada.iJor = 0
        Datos_Jornada.iJorProx = 0
        Datos_Jornada.sFecProx = ""


        Select Case Datos_Compe.idDeporte

            ' Sports with events read CalendarioPruebas, which has no CodFase here, so iFas stays
            ' 0 for them.
            Case 11, 10, 111, 211, 9, 109 ' Deportes con Pruebas/Fases

                sql = "SELECT Jornada, Fecha FROM CalendarioPruebas "
                sql = sql & " WHERE idCompe = " & iCompe.ToString
                ' States 0, 8, 9 and 100 are not counted as played; with Fecha DESC the first row
                ' gives the latest played round.
                sql = sql & "   AND idEstado NOT IN (0,8,9,100)"
                sql = sql & " ORDER BY Fecha DESC"

                dtFasePro = New DataTable

                Try
                    daFasePro = New OdbcDataAdapter(sql, odbcMysql)
                    daFasePro.Fill(dtFasePro)
                    daFasePro.Dispose()

                Catch Err
                    WriteLog(Err.ToString)
                    Exit Sub

                End Try

                daFasePro = Nothing

                If dtFasePro.Rows.Count > 0 Then

                    Datos_Jornada.iJor = dtFasePro.Rows(0).Item("Jornada")
                    sFechaIni = Trim(CStr(dtFasePro.Rows(0).Item("Fecha")))

                End If

                dtFasePro = Nothing

            Case Else

                sql = "SELECT Jornada, CodFase, Fecha FROM Calendario "
                sql = sql & " WHERE idCompe = " & iCompe.ToString
                sql = sql & "   AND idEstado NOT IN (0,8,9,100)"
                ' Among rows on the latest date and time, the lowest CodFase comes first.
                sql = sql & " ORDER BY Fecha DESC, Hora DESC, CodFase"

                dtFasePro = New DataTable

                Try
                    daFasePro = New OdbcDataAdapter(sql, odbcMysql)
                    daFasePro.Fill(dtFasePro)
                    daFasePro.Dispose()

                Catch Err
                    WriteLog(Err.ToString)
                    Exit Sub

                End Try

                daFasePro = Nothing

                If dtFasePro.Rows.Count > 0 Then

                    Datos_Jornada.iJor = dtFasePro.Rows(0).Item("Jornada")
                    Datos_Jornada.iFas = dtFasePro.Rows(0).Item("CodFase")
                    sFechaIni = Trim(CStr(dtFasePro.Rows(0).Item("Fecha")))

                End If

                dtFasePro = Nothing

        End Select

        ' Segunda consulta

        Select Case Datos_Compe.idDeporte

            Case 11, 10, 111, 211, 9, 109 ' Deportes con Pruebas/Fases

                sql = "SELECT Jornada, Fecha FROM CalendarioPruebas "
                sql = sql & " WHERE idCompe = " & iCompe.ToString
                sql = sql & "   AND Fecha > ?"

                ' Hay que coger jornadas que no han terminado, por si hubiera alguno con el resultado con algún gol, por ejemplo.
                sql = sql & "   AND idEstado NOT IN (7,8,9,100)"
                sql = sql & " ORDER BY Fecha, Jornada"

                dtFasePro = New DataTable

                Try
                    daFasePro = New OdbcDataAdapter(sql, odbcMysql)
                    ' ODBC binds ? markers by position, so the name passed to AddWithValue is only
                    ' a label; the value is the date of the last played round.
                    daFasePro.SelectCommand.Parameters.AddWithValue("Fecha", sFechaIni)
                    daFasePro.Fill(dtFasePro)
                    daFasePro.Dispose()

                Catch Err
                    WriteLog(Err.ToString)
                    Exit Sub

                End Try

                daFasePro = Nothing

                If dtFasePro.Rows.Count > 0 Then

                    If Trim(CStr(dtFasePro.Rows(0).Item("Fecha"))) <> "" Then

                        ' For event sports a next round is recorded only when it differs from the
                        ' last played one; iFasProx is forced to 0 because these rows carry no
                        ' phase.
                        If dtFasePro.Rows(0).Item("Jornada") <> Datos_Jornada.iJor Then

                            Datos_Jornada.iJorProx = dtFasePro.Rows(0).Item("Jornada")
                            Datos_Jornada.iFasProx = 0
                            Datos_Jornada.sFecProx = Calcular_Fecha_Menos_2Dias(Trim(CStr(dtFasePro.Rows(0).Item("Fecha"))), sFechaIni)

                        End If

                    End If

                End If

                dtFasePro = Nothing

            Case Else

                sql = "SELECT Jornada, CodFase, Fecha FROM Calendario "
                sql = sql & " WHERE idCompe = " & iCompe.ToString
                sql = sql & "   AND Fecha > ?"

                ' Hay que coger jornadas que no han terminado, por si hubiera alguno con el resultado con algún gol, por ejemplo.
                sql = sql & "   AND idEstado NOT IN (7,8,9,100)"

                ' Habrá que coger siempre la Fase mayor si hay varias jornadas futuras...
                sql = sql & "   AND idLoc >= 0 AND idVis >= 0"
                sql = sql & " ORDER BY Fecha, CodFase DESC, Jornada"
                dtFasePro = New DataTable

                Try
                    daFasePro = New OdbcDataAdapter(sql, odbcMysql)
                    daFasePro.SelectCommand.Parameters.AddWithValue("Fecha", sFechaIni)
                    daFasePro.Fill(dtFasePro)
                    daFasePro.Dispose()

                Catch Err
                    WriteLog(Err.ToString)
                    Exit Sub

                End Try

                daFasePro = Nothing

                If dtFasePro.Rows.Count > 0 Then

                    If Trim(CStr(dtFasePro.Rows(0).Item("Fecha"))) <> "" Then

                        Select Case Datos_Compe.idTipoCompe

                            ' Competition type 4 records the next round and phase but leaves
                            ' sFecProx empty, so its DSIG is empty.
                            Case 4

                                Datos_Jornada.iJorProx = CShort(dtFasePro.Rows(0).Item("Jornada"))
                                Datos_Jornada.iFasProx = CShort(dtFasePro.Rows(0).Item("CodFase"))

                            Case Else

                                Datos_Jornada.iJorProx = CShort(dtFasePro.Rows(0).Item("Jornada"))
                                Datos_Jornada.iFasProx = CShort(dtFasePro.Rows(0).Item("CodFase"))
                                Datos_Jornada.sFecProx = Calcular_Fecha_Menos_2Dias(Trim(CStr(dtFasePro.Rows(0).Item("Fecha"))), sFechaIni)

                        End Select

                    End If

                End If

                dtFasePro = Nothing

        End Select

        ' Al final se obtiene la última fase jugada en la jornada (Copas)
        '                     la última jornada de la fase Liga o Eliminatoria (FIN)
        '                     la última fase jugada en la jornada de últimos jugados

        Select Case Datos_Compe.idTipoCompe

            ' Types 1, 4, 5 and 7 need no third query; only pelota sports of types 2, 3, 6 and 11
            ' compute iFasDto.
            Case 1, 4, 5, 7

            Case 2, 3, 6, 11

                Select Case Datos_Compe.idDeporte

                    Case 12, 112, 212

                        sql = "SELECT MIN(CodFase) FROM Calendario "
                        sql = sql & " WHERE idCompe = " & iCompe.ToString
                        sql = sql & "   AND idEstado = 1"

                        dtFasePro = New DataTable

                        Try
                            daFasePro = New OdbcDataAdapter(sql, odbcMysql)
                            daFasePro.Fill(dtFasePro)
                            daFasePro.Dispose()

                        Catch Err
                            WriteLog(Err.ToString)
                            Exit Sub

                        End Try

                        daFasePro = Nothing

                        If dtFasePro.Rows.Count > 0 Then

                            ' MIN over no matching rows still returns one row holding NULL, so the
                            ' IsDBNull test keeps iFasDto at 0.
                            If Not IsDBNull(dtFasePro.Rows(0).Item(0)) Then
                                Datos_Jornada.iFasDto = dtFasePro.Rows(0).Item(0)

                            End If

                        End If

                        dtFasePro = Nothing

                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Picks the date DSIG shows for the next round from the next date (sFechaMenorPro) and the
    ''' last played date (sFechaMayorFin), both yyyymmdd. The gap in days chooses the start. A gap
    ''' of 1 or less gives the next date itself, unless the next phase and round equal the last
    ''' ones. A gap of 2 or 3 also gives the next date. Longer gaps step back 2 days, or 4 for
    ''' sports 10 and 11. The start is then moved forward until it lies after the last played date.
    ''' </summary>
    Public Function Calcular_Fecha_Menos_2Dias(ByVal sFechaMenorPro As String, ByVal sFechaMayorFin As String) As String

        Dim a As Short
        Dim dFechaMenorPro As Date
        Dim dFechaMayorFin As Date
        Dim sFechaIni As String = ""
        Dim sFechaFin As String = ""

        ' An empty last played date counts as a gap of 4 and falls into the step-back case.
        If sFechaMayorFin = "" Then
            a = 4
        Else
            ' Both dates are split into year, month and day; DateDiff counts days from the last
            ' played date to the next one, e.g. a next date three days later gives 3.
            dFechaMenorPro = New Date(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)))
            dFechaMayorFin = New Date(CShort(Mid(sFechaMayorFin, 1, 4)), CShort(Mid(sFechaMayorFin, 5, 2)), CShort(Mid(sFechaMayorFin, 7, 2)))
            a = DateDiff(DateInterval.Day, dFechaMayorFin, dFechaMenorPro)

        End If

        Select Case a

            Case Is <= 1

                ' With a gap of 1 or less, the next date is used only if the next phase and round
                ' differ from the last played ones; otherwise no date is chosen and none is
                ' returned.
                If Not (Datos_Jornada.iFas = Datos_Jornada.iFasProx And Datos_Jornada.iJor = Datos_Jornada.iJorProx) Then
                    sFechaIni = Formatear_Fechas(sFechaMenorPro, "AMD", "D/M/A")
                End If

            Case 2, 3

                ' DateSerial adds the gap to the last played day, which reproduces the next date
                ' and rolls over month ends; e.g. last day D and gap 3 give D+3.
                sFechaIni = Trim(CStr(DateSerial(CShort(Mid(sFechaMayorFin, 1, 4)), CShort(Mid(sFechaMayorFin, 5, 2)), CShort(Mid(sFechaMayorFin, 7, 2)) + a)))

            Case Else

                Select Case Datos_Compe.idDeporte

                    ' Sports 10 and 11 step back 4 days, e.g. last played D and next D+6 give D+2.
                    ' A next date of D+4 gives D, which the loop below moves to D+1.
                    Case 10, 11

                        ' Fecha Inicial-4
                        sFechaIni = Trim(CStr(DateSerial(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)) - 4)))

                    ' Other sports step back 2 days, e.g. last played D and next D+5 give D+3.
                    Case Else

                        ' Fecha Inicial-2
                        ' Para poder buscar los días de la competición, por si hubiera que cambiar la fecha de la caché
                        sFechaIni = Trim(CStr(DateSerial(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)) - 2)))

                End Select


        End Select

        If sFechaIni <> "" Then

            ' The date text from CStr is turned back into yyyymmdd with the D/M/A pattern, so this
            ' expects CStr to produce day/month/year. The fixed-width result lets plain string
            ' comparison order the dates.
            sFechaFin = Formatear_Fechas(sFechaIni, "D/M/A", "AMD")

            ' Advances one day at a time until the candidate is strictly after the last played
            ' date.
            Do While sFechaFin <= sFechaMayorFin

                sFechaIni = Trim(CStr(DateSerial(CShort(Mid(sFechaFin, 1, 4)), CShort(Mid(sFechaFin, 5, 2)), CShort(Mid(sFechaFin, 7, 2)) + 1)))
                sFechaFin = Formatear_Fechas(sFechaIni, "D/M/A", "AMD")

            Loop

        End If

        Calcular_Fecha_Menos_2Dias = sFechaFin

    End Function

    ''' <summary>
    ''' Returns a comma-separated list of competition ids. For division 3 or lower, it lists every
    ''' competition with idCompeUnico 7300, 7301 or 7302 and idEstado 0, highest division first;
    ''' e.g. rows 45, 44 and 43 give "45,44,43". For higher divisions it returns just iCom. If the
    ''' query fails, it logs the error and the list comes back empty.
    ''' </summary>
    Public Function Sacar_IDS_Competiciones_Motos(ByRef iCom As Integer) As String

        Dim iCon, iDiv As Integer
        Dim dt As DataTable
        Dim da As OdbcDataAdapter
        Dim sConsulta As String = ""
        Dim Err As System.Exception

        Sacar_IDS_Competiciones_Motos = ""

        iDiv = GetCampoCompeticion(iCom, "Division")

        If iDiv <= 3 Then

            sConsulta = "SELECT idCompe FROM Competiciones"
            sConsulta = sConsulta & "   WHERE idCompeUnico IN (7300,7301,7302)"
            sConsulta = sConsulta & "  AND idEstado = 0 "
            sConsulta = sConsulta & "   ORDER BY Division DESC"

            dt = New DataTable

            Try
                da = New OdbcDataAdapter(sConsulta, odbcMysql)
                da.Fill(dt)
                da.Dispose()

            Catch Err
                WriteLog(Err.ToString)
                Exit Function

            End Try

            da = Nothing

            For iCon = 0 To dt.Rows.Count - 1

                If Sacar_IDS_Competiciones_Motos = "" Then
                    Sacar_IDS_Competiciones_Motos = Trim(CStr(dt.Rows(iCon).Item("idCompe")))
                Else
                    Sacar_IDS_Competiciones_Motos = Sacar_IDS_Competiciones_Motos & "," & Trim(CStr(dt.Rows(iCon).Item("idCompe")))

                End If

            Next

            dt = Nothing

        Else

            Sacar_IDS_Competiciones_Motos = Trim(CStr(iCom))

        End If

    End Function


    ''' <summary>
    ''' Loads a written calendar file and replaces every occurrence of sTipoOri with sTipoDes in the
    ''' FN attribute of each DG element under the root. It stores that value in both FN and FG and
    ''' saves the file in place; e.g. FN CNC_00042.Xml with CNC to CNF becomes CNF_00042.Xml.
    ''' Returns 0, -2005 when the file cannot be loaded or -2006 when it cannot be saved, with
    ''' sMensaje explaining either failure.
    ''' </summary>
    Public Function CNC_Cambiar_Atributos_FN_FG(ByVal sDirectorio As String, ByVal sFichero As String, _
                                                ByVal sTipoOri As String, ByVal sTipoDes As String, _
                                                ByRef sMensaje As String)

        Dim i As Short
        Dim Err As Exception
        Dim sValor As String
        Dim db As New XmlDocument
        Dim m_ListaNodos As XmlNodeList

        CNC_Cambiar_Atributos_FN_FG = 0

        ' With XmlResolver set to Nothing, the document does not fetch external resources such as
        ' DTDs while loading.
        db.XmlResolver = Nothing

        Try
            db.Load(RutaLocal(sDirectorio & sFichero))
        Catch Err
            sMensaje = "ERROR al leer el fichero " & sDirectorio & sFichero & " para cambiar los atributos FN y FG"
            CNC_Cambiar_Atributos_FN_FG = -2005

            Exit Function

        End Try

        m_ListaNodos = Nothing
        m_ListaNodos = db.SelectNodes("*/DG")

        For i = 0 To m_ListaNodos.Count - 1

            sValor = m_ListaNodos.Item(i).SelectSingleNode("@FN").Value
            sValor = Replace(sValor, sTipoOri, sTipoDes)
            m_ListaNodos.Item(i).SelectSingleNode("@FN").Value = sValor

            ' FG takes the rewritten FN value, so both attributes end up equal.
            m_ListaNodos.Item(i).SelectSingleNode("@FG").Value = sValor

        Next

        Try
            db.Save(RutaLocal(sDirectorio & sFichero))

        Catch Err
            sMensaje = "ERROR al grabar el fichero " & sDirectorio & sFichero & " después de cambiar los atributos FN y FG"
            CNC_Cambiar_Atributos_FN_FG = -2006

        End Try

    End Function

    ''' <summary>
    ''' Reads the whole file and counts how often each comma-separated marker occurs as plain text.
    ''' The i-th opening marker is compared with the i-th closing marker, and the first pair whose
    ''' counts differ is reported. An empty result means every pair matched. Markers are prefixes
    ''' such as "&lt;Par", so the check is textual and does not parse the XML.
    ''' </summary>
    Public Function CNC_Comprobar_Nodos_Xml(ByVal sFic As String, ByVal sNodosIni As String, ByVal sNodosFin As String) As String

        Dim iCon As Integer
        Dim arrNodosIni() As String
        Dim arrNodosFin() As String
        Dim sw As System.IO.StreamReader
        Dim sLinea, sBlq As String
        Dim bHallado As Boolean
        Dim iCon1 As Short
        Dim arrVeces1() As Short
        Dim arrVeces2() As Short

        CNC_Comprobar_Nodos_Xml = ""

        arrNodosIni = Split(sNodosIni, ",")
        arrNodosFin = Split(sNodosFin, ",")

        ' ReDim takes an upper bound, not a length, so each array gets one spare slot; only the
        ' first Length entries are used.
        ReDim arrVeces1(arrNodosIni.Length)
        ReDim arrVeces2(arrNodosFin.Length)

        ' detectEncodingFromByteOrderMarks is True, so a byte order mark at the start of the file
        ' is honoured.
        sw = New IO.StreamReader(RutaLocal(sFic), System.Text.Encoding.UTF8, True)
        sBlq = sw.ReadToEnd
        sw.Close()

        For iCon1 = 0 To arrNodosIni.Length - 1
            arrVeces1(iCon1) = 0
        Next

        For iCon1 = 0 To arrNodosIni.Length - 1

            bHallado = False
            sLinea = sBlq

            Do While Not bHallado

                ' InStr is 1-based and returns 0 when the marker is not found, which ends the
                ' search for that marker.
                iCon = InStr(sLinea, arrNodosIni(iCon1))

                If iCon = 0 Then
                    bHallado = True

                Else
                    ' The search resumes one character past the end of the match; e.g. "<DG" found
                    ' at 5 makes the rest start at 9. The skipped character follows the marker, a
                    ' space, ">" or line break in the generated file.
                    sLinea = Mid(sLinea, iCon + Len(arrNodosIni(iCon1)) + 1)
                    arrVeces1(iCon1) = arrVeces1(iCon1) + 1

                End If

            Loop

        Next

        For iCon1 = 0 To arrNodosFin.Length - 1
            arrVeces2(iCon1) = 0
        Next

        For iCon1 = 0 To arrNodosFin.Length - 1

            bHallado = False
            sLinea = sBlq

            Do While Not bHallado

                iCon = InStr(sLinea, arrNodosFin(iCon1))

                If iCon = 0 Then
                    bHallado = True

                Else
                    sLinea = Mid(sLinea, iCon + Len(arrNodosFin(iCon1)) + 1)
                    arrVeces2(iCon1) = arrVeces2(iCon1) + 1

                End If

            Loop

        Next


        For iCon1 = 0 To arrNodosIni.Length - 1

            ' Counts are paired by position, so both lists must name their markers in the same
            ' order.
            If arrVeces1(iCon1) <> arrVeces2(iCon1) Then

                CNC_Comprobar_Nodos_Xml = "Nodo " & arrNodosIni(iCon1) & " aparece " & Trim(CStr(arrVeces1(iCon1))) & _
                                          " veces DISTINTO de " & arrNodosFin(iCon1) & " aparece " & Trim(CStr(arrVeces2(iCon1)))
                Exit For

            End If

        Next

    End Function

    ''' <summary>
    ''' Writes an AEs block listing, in idCal order, the matches of the competition in state 100,
    ''' each as an empty AE element with its id; with none, the block is written empty. A failed
    ''' query is logged and the method returns after the opening tag.
    ''' </summary>
    Public Sub CNC_Generar_Partidos_Cancelados(ByVal idCompe As Integer)

        Dim iCon As Integer
        Dim Err As System.Exception
        Dim da As OdbcDataAdapter
        Dim dt As DataTable

        sLinea = "<AEs>"
        streamWriter.WriteLine(vbTab & sLinea)

        sql = "SELECT idCal FROM Calendario WHERE idCompe = " & Trim(CStr(idCompe)) & " AND idEstado = 100 ORDER BY idCal"

        dt = New DataTable

        Try
            da = New OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()

        Catch Err
            WriteLog(Err.ToString)
            Exit Sub

        End Try

        da = Nothing

        For iCon = 0 To dt.Rows.Count - 1

            sLinea = "<AE ID=" & Chr(34) & Trim(CStr(dt.Rows(iCon).Item("idCal"))) & Chr(34) & ">" & "</AE>"
            streamWriter.WriteLine(vbTab & sLinea)

        Next

        dt = Nothing

        sLinea = "</AEs>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Returns True when CalendarioPruebas has at least one row for the given competition, match
    ''' and event id. It returns False when none exists, or when the query or anything else fails; a
    ''' failed query is also logged.
    ''' </summary>
    Public Function CheckIfExistePrueba(ByVal idCompe As Integer, ByVal idCal As Integer, ByVal idPruebaUnico As Integer) As Boolean

        Dim Err As System.Exception

        Try

            CheckIfExistePrueba = False

            Dim sConsulta As String = "SELECT idPruebaUnico FROM CalendarioPruebas"
            sConsulta = sConsulta & "   WHERE idCompe =" & Trim(CStr(idCompe))
            sConsulta = sConsulta & "  AND idCal = " & Trim(CStr(idCal))
            sConsulta = sConsulta & "  AND idPruebaUnico = " & Trim(CStr(idPruebaUnico))

            Dim dt As DataTable
            Dim da As OdbcDataAdapter

            dt = New DataTable

            Try
                da = New OdbcDataAdapter(sConsulta, odbcMysql)
                da.Fill(dt)
                da.Dispose()

            Catch Err
                WriteLog(Err.ToString)
                Exit Function

            End Try

            da = Nothing

            If dt.Rows.Count > 0 Then
                CheckIfExistePrueba = True
            Else
                CheckIfExistePrueba = False

            End If

            dt = Nothing

        Catch Err

            CheckIfExistePrueba = False

        End Try

    End Function


End Module
