' Writes a sports agenda as XML text through the shared streamWriter and keeps send metadata in
' strDatosEnvio. AGE_Seccion_Datos_Generales writes one DG header line. AGE_ListarAgenda then
' writes DIA blocks, each holding EVENTO elements, from the "Agenda" table of dsBaseAgenda.
' GetidsTelevisiones and GetCodigosDirecto build comma-joined strings from table rows or
' parameters, and OMO_Sacar_Configuracion fills strOMO from a configuration file. The writing
' methods build each line in the module-level sLinea, so streamWriter must be open before either
' of them is called.
Imports ALVIREN.Mdl_Generales
Imports ALVIREN.Variables_Globales
Imports System.Xml


Partial Module Mdl_Xml_AGE

    ''' <summary>
    ''' The return value and the ByRef sTvs are two parallel lists. For example, if the row for idTv
    ''' 5 holds idsTelevisiones "3, x,1", the token "x" is dropped and the filter becomes "idTv
    ''' IN(3,1)". Rows come back ordered by idTv, so the function returns "1,3" and sTvs receives
    ''' the two nbTV values in that same order.
    ''' </summary>
    Public Function GetidsTelevisiones(ByVal idTv As Integer, ByRef sTvs As String) As String
        Dim sTvsNB As String = ""
        Dim aTvs() As String
        Dim iTv As Short
        Dim sFiltro As String
        Dim sOrden As String
        Dim drSel() As DataRow
        ' sTvs is cleared up front, so when idTv has no row or no numeric ids, the caller gets ""
        ' in both outputs.
        sTvs = ""

        With dsBaseAgenda.Tables("TVs")
            ' Montamos el FILTRO 
            sFiltro = "idTV = " & Trim(idTv)
            drSel = .Select(sFiltro)
            ' Only the first matching row is read; any further rows with the same idTV are
            ' ignored.
            If drSel.Count > 0 Then
                aTvs = Split(Trim(drSel(0)("idsTelevisiones")), ",")

                Dim sTelevisiones As String = ""
                For iTv = 0 To (UBound(aTvs))
                    ' Only numeric tokens reach the IN filter. Other text would otherwise end up
                    ' inside the Select expression.
                    If IsNumeric(Trim(aTvs(iTv))) Then
                        If sTelevisiones = "" Then
                            sTelevisiones = Trim(aTvs(iTv))
                        Else
                            sTelevisiones = sTelevisiones & "," & Trim(aTvs(iTv))
                        End If
                    End If
                Next iTv

                ' This early return leaves sTvs as the "" set above.
                If sTelevisiones = "" Then Return sTvsNB
                sFiltro = "idTv IN(" & sTelevisiones & ")"
                sOrden = "idTv"

                ' The same TVs table is queried a second time, so the ids listed in
                ' idsTelevisiones must themselves be idTV values in that table. Ids with no row
                ' are left out of both lists.
                Dim drSelTvs() As DataRow = .Select(sFiltro, sOrden)
                If drSelTvs.Count > 0 Then
                    Dim sidTvs As String = ""
                    Dim sTvsNbs As String = ""
                    ' Ids and names are appended in the same pass, so the two lists keep matching
                    ' positions.
                    For iTv = 0 To (UBound(drSelTvs))
                        If sidTvs = "" Then
                            sidTvs = Trim(drSelTvs(iTv)("idTV"))
                        Else
                            sidTvs = sidTvs & "," & Trim(drSelTvs(iTv)("idTV"))
                        End If
                        If sTvsNbs = "" Then
                            sTvsNbs = Trim(drSelTvs(iTv)("nbTV"))
                        Else
                            sTvsNbs = sTvsNbs & "," & Trim(drSelTvs(iTv)("nbTV"))
                        End If
                    Next iTv
                    sTvs = sTvsNbs
                    sTvsNB = sidTvs
                Else
                    sTvs = ""
                    sTvsNB = ""
                End If
            End If
        End With
        Return (sTvsNB)

    End Function
    ''' <summary>
    ''' Writes a single DG element whose attributes come from Datos_Compe, FechaDesde, FechaHasta,
    ''' sFichero_XML and the two arguments. It then fills strDatosEnvio with the matching send data.
    ''' </summary>
    Public Sub AGE_Seccion_Datos_Generales(ByVal idCliMaster As Integer, ByVal idAlias As Short)

        ' Attribute values are put in quotes but not escaped. A quote or "&" in any of these
        ' values would go into the line unchanged.
        sLinea = "<DG " _
               & "ID" _
               & "=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34) _
               & " "

        sLinea = sLinea _
                    & " " & "DES" _
                    & "=" & Chr(34) & ANSI_To_UTF8("Agenda deportiva") & Chr(34)

        sLinea = sLinea _
                    & " " & "DEP" _
                    & "=" & Chr(34) & Trim(999) & Chr(34)

        sLinea = sLinea _
                    & " " & "FECHAINICIO" _
                    & "=" & Chr(34) & Trim(FechaDesde) & Chr(34)

        sLinea = sLinea _
                    & " " & "FECHAFIN" _
                    & "=" & Chr(34) & Trim(FechaHasta) & Chr(34)

        sLinea = sLinea _
                & " " & "FN" _
                & "=" & Chr(34) & sFichero_XML & Chr(34)

        sLinea = sLinea _
                & " " & "FG" _
                & "=" & Chr(34) & sFichero_XML & Chr(34)

        ' The clock is read once, so every part of TS comes from the same instant, written as
        ' yyyyMMddHHmmss.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea _
                    & " " & "TS" _
                    & "=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) _
                                    & String.Format("{0:00}", dtAhora.Month) _
                                    & String.Format("{0:00}", dtAhora.Day) _
                                    & String.Format("{0:00}", dtAhora.Hour) _
                                    & String.Format("{0:00}", dtAhora.Minute) _
                                    & String.Format("{0:00}", dtAhora.Second) & Chr(34)

        sLinea = sLinea _
                    & " " & "IDUNICO" _
                    & "=" & Chr(34) & Trim(9999) & Chr(34)


        ' TEMP takes the current local year and does not use Datos_Compe.Temporada.
        ' strDatosEnvio.idTemp, set below, does use Temporada.
        sLinea = sLinea _
                    & " " & "TEMP" _
                    & "=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & Chr(34)


        sLinea = sLinea _
                    & " " & "IDCLIENTE" _
                    & "=" & Chr(34) & Trim(idCliMaster) & Chr(34)

        sLinea = sLinea _
                    & " " & "IDALIAS" _
                    & "=" & Chr(34) & Trim(idAlias) & Chr(34)

        ' The element is closed straight away with an empty body and written with a single leading
        ' tab.
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' The reset runs before the assignments, so any field it sets and this method also sets
        ' ends up with the value assigned here.
        ResetStrArchivoEnviar()
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml

        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada

        strDatosEnvio.idDep = 99 ' DEPORTE GENERAL
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0

        ' The client id goes into idTabla as text, while idLoc and idVis are fixed at zero for the
        ' whole agenda.
        strDatosEnvio.idTabla = Trim(idCliMaster)

        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML

    End Sub
    ''' <summary>
    ''' Rows are filtered by the Datos_Param date range and sorted by FechaUTC first, so all rows
    ''' for one UTC day come next to each other. Each time the first ten characters of FechaUtc
    ''' change, the open DIA is closed and a new one is started.
    ''' </summary>
    Public Sub AGE_ListarAgenda()

        Dim sFechaA As String
        Dim sFechaUTC As String
        Dim aDataRows() As DataRow
        Dim sFiltro As String
        Dim sOrden As String
        Dim aFecha As String
        Dim iDia, iMes, iAnio, iRow As Integer

        '  Guardamos la fecha y la hora de actualizacion de la agenda
        sFechaA = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" _
                & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" _
                & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

        With dsBaseAgenda.Tables("Agenda")
            ' Fecha is compared against sFecIni and sFecFin as quoted literals inside the filter.
            ' Rows with idDeporte 0 are always left out.
            sFiltro = "idDeporte <> 0 AND Fecha >= '" & Trim(Datos_Param.sFecIni) & "' AND Fecha <= '" & Trim(Datos_Param.sFecFin) & "'"
            sOrden = "FechaUTC, idDeporte, idCompe, idLoc"
            aDataRows = .Select(sFiltro, sOrden)
        End With

        sFechaUTC = ""
        ' On an empty result the loop does nothing, sFechaUTC stays "", and no DIA element is
        ' written.
        For iRow = 0 To UBound(aDataRows)
            Try
                ' Para la AGENDA contruimos el TAG con los datos recuperados del DataSet
                aFecha = Mid(aDataRows(iRow)("FechaUtc"), 1, 10)
                ' sFechaUTC holds the day of the DIA that is currently open; "" means none is
                ' open.
                If aFecha <> sFechaUTC Then
                    If sFechaUTC <> "" Then
                        sLinea = "</DIA>"
                        streamWriter.WriteLine(vbTab & sLinea)
                        sFechaUTC = ""
                    End If

                    ' The code reads the FechaUtc text as year in characters 1-4, month in 6-7 and
                    ' day in 9-10. The HORAUTC attribute below takes characters 12-16.
                    iDia = Mid(aDataRows(iRow)("FechaUtc"), 9, 2)
                    iMes = Mid(aDataRows(iRow)("FechaUtc"), 6, 2)
                    iAnio = Mid(aDataRows(iRow)("FechaUtc"), 1, 4)

                    sLinea = "<DIA"
                    ' Padding the parts gives an eight-digit idDIA of year, month and day. For
                    ' example, year 2030, month 3 and day 7 become "20300307".
                    sLinea = sLinea & " idDIA=" & Chr(34) & String.Format("{0:0000}", iAnio) _
                                                           & String.Format("{0:00}", iMes) _
                                                           & String.Format("{0:00}", iDia) & Chr(34)


                    sLinea = sLinea & " " & "FECHA" & "=" & Chr(34) & Trim(aDataRows(iRow)("Fecha")) & Chr(34)

                    sLinea = sLinea & ">"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                    sFechaUTC = aFecha
                End If

                sLinea = "<EVENTO"

                sLinea = sLinea & " " & "idAGENDA" & "=" & Chr(34) & Trim(aDataRows(iRow)("idAgenda")) & Chr(34)

                sLinea = sLinea & " " & "idTIPOEVENTO" & "=" & Chr(34) & Trim(aDataRows(iRow)("idTipoEvento")) & Chr(34)

                sLinea = sLinea & " " & "idDEPORTE" & "=" & Chr(34) & Trim(aDataRows(iRow)("idDeporte")) & Chr(34)

                sLinea = sLinea & " " & "nbDEPORTE" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbDeporte")) & Chr(34)

                sLinea = sLinea & " " & "idCOMPE" & "=" & Chr(34) & Trim(aDataRows(iRow)("idCompe")) & Chr(34)

                sLinea = sLinea & " " & "nbCOMPE" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbCompe")) & Chr(34)

                sLinea = sLinea & " " & "idTEMPORADA" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("Temporada")) & Chr(34)
                sLinea = sLinea & " " & "nbTEMPORADA" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbTemporada")) & Chr(34)

                sLinea = sLinea & " " & "idCOMPEUNICO" & "=" & Chr(34) & Trim(aDataRows(iRow)("idCompeUnico")) & Chr(34)

                sLinea = sLinea & " " & "nbEQUIPOLOC" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbEquipoLoc")) & Chr(34)
                sLinea = sLinea & " " & "nbEQUIPOVIS" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbEquipoVis")) & Chr(34)

                sLinea = sLinea & " " & "abrEQUIPOLOC" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("abrEquipoLoc")) & Chr(34)
                sLinea = sLinea & " " & "abrEQUIPOVIS" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("abrEquipoVis")) & Chr(34)

                sLinea = sLinea & " " & "idFASE" & "=" & Chr(34) & Trim(aDataRows(iRow)("CodFase")) & Chr(34)
                sLinea = sLinea & " " & "nbFASE" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbFase")) & Chr(34)

                sLinea = sLinea & " " & "JOR" & "=" & Chr(34) & Trim(aDataRows(iRow)("Jornada")) & Chr(34)
                sLinea = sLinea & " " & "GR" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("Grupo")) & Chr(34)

                sLinea = sLinea & " " & "FECHAUTC" & "=" & Chr(34) & Trim(aDataRows(iRow)("FechaUtc")) & Chr(34)

                sLinea = sLinea & " " & "HORAUTC" & "=" & Chr(34) & Mid(aDataRows(iRow)("FechaUtc"), 12, 5) & Chr(34)

                sLinea = sLinea & " " & "FECHAHLE" & "=" & Chr(34) & Trim(aDataRows(iRow)("Fecha")) & Chr(34)
                sLinea = sLinea & " " & "HORAHLE" & "=" & Chr(34) & Trim(aDataRows(iRow)("Hora")) & Chr(34)

                sLinea = sLinea & " " & "idESTADIO" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("idEstadio")) & Chr(34)
                sLinea = sLinea & " " & "nbESTADIO" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("nbEstadio")) & Chr(34)

                sLinea = sLinea & " " & "CIUDAD" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("Ciudad")) & Chr(34)

                sLinea = sLinea & " " & "COORDENADAS" & "=" & Chr(34) & ANSI_To_UTF8(Trim(aDataRows(iRow)("Coordenadas"))) & Chr(34)

                sLinea = sLinea & " " & "idPAISISO" & "=" & Chr(34) & ANSI_To_UTF8(Trim(aDataRows(iRow)("idPaisIso"))) & Chr(34)
                sLinea = sLinea & " " & "nbPAISISO" & "=" & Chr(34) & ANSI_To_UTF8(aDataRows(iRow)("PaisISO")) & Chr(34)

                sLinea = sLinea & " " & "idsTVS" & "=" & Chr(34) & ANSI_To_UTF8(Trim(aDataRows(iRow)("idsTelevisiones"))) & Chr(34)
                sLinea = sLinea & " " & "nbTVS" & "=" & Chr(34) & ANSI_To_UTF8(Trim(aDataRows(iRow)("nbTelevisiones"))) & Chr(34)

                sLinea = sLinea & " " & "codsEVENTO" & "=" & Chr(34) & Trim(aDataRows(iRow)("CodigosDirecto")) & Chr(34)

                sLinea = sLinea & " " & "idDIRECTO" & "=" & Chr(34) & Trim(aDataRows(iRow)("idDirecto")) & Chr(34)

                ' sFechaA is the GMT date worked out once before the loop, so every event in the
                ' run carries the same update date.
                sLinea = sLinea & " " & "FECHAACTUALIZACION" & "=" & Chr(34) & sFechaA & Chr(34)

                '-->> Terminamos el datoGeneral
                sLinea = sLinea & ">"
                ' The event name is placed in a CDATA section on its own line between the opening
                ' and closing EVENTO tags, so its text is not handled as markup.
                Dim sEvento As String = vbTab & vbTab & vbTab & "<![CDATA[" & Trim(aDataRows(iRow)("nbEvento")) & "]]>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                ' Datos del EVENTO
                streamWriter.WriteLine(sEvento)

                ' Cerramos el Evento
                sLinea = "</EVENTO>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)

            Catch ex As Exception
                ' A failing row is logged and the loop moves on to the next row. Any lines already
                ' written for that row stay in the output.
                WriteLog(ex.ToString)
            End Try

        Next iRow

        ' Closes the last day's DIA, because the loop only closes a day when the next day begins.
        If sFechaUTC <> "" Then
            sLinea = "</DIA>"
            streamWriter.WriteLine(vbTab & sLinea)
        End If

    End Sub
    ''' <summary>
    ''' Builds a comma-separated "name=value" string of match identifiers, chosen by the idDeporte
    ''' group. Every branch starts from, or is made up only of, "idCompe=" followed by the local
    ''' idCompe, except when idCalElvitra is above zero.
    ''' </summary>
    Public Function GetCodigosDirecto(ByVal idDeporte As Integer, ByVal idCompe As Integer, ByVal idCompeElvitra As Integer, ByVal idSeasonElvitra As Integer, ByVal idEquipoLoc As Integer, ByVal idEquipoVis As Integer, ByVal idEquipoLocElvitra As Integer, ByVal idEquipoVisElvitra As Integer, ByVal idCal As Integer, ByVal idCalElvitra As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal idDirecto As Integer) As String

        Dim sCodsDirecto As String
        Dim sCodDirecto As String

        sCodsDirecto = ""

        sCodDirecto = ""

        ' Sports codes outside the listed cases fall through to Case Else, which gives only the
        ' idCompe pair.
        Select Case idDeporte

            Case 1, 101, 116

                ' When idCalElvitra is above zero, the five external ids replace the local idCompe
                ' entirely, e.g.
                ' "idCompe=8,idTemporada=15,idEquipoLoc=1,idEquipoVis=2,idPartido=900".
                If idCalElvitra > 0 Then

                    sCodsDirecto = sCodsDirecto & "idCompe=" & Trim(idCompeElvitra)
                    sCodsDirecto = sCodsDirecto & ",idTemporada=" & Trim(idSeasonElvitra)
                    sCodsDirecto = sCodsDirecto & ",idEquipoLoc=" & Trim(idEquipoLocElvitra)
                    sCodsDirecto = sCodsDirecto & ",idEquipoVis=" & Trim(idEquipoVisElvitra)
                    sCodsDirecto = sCodsDirecto & ",idPartido=" & Trim(idCalElvitra)

                Else

                    sCodsDirecto = "idCompe=" & Trim(idCompe)

                End If

            Case 12, 112, 212

                sCodsDirecto = "idCompe=" & Trim(idCompe)

                ' With idCompe 42, idCal 5 and idDirecto 1, the result is
                ' "idCompe=42,CodigoPartido=POB_00042_05.Xml". When idDirecto is zero or less,
                ' only "idCompe=42" is returned.
                If idDirecto > 0 Then

                    sCodsDirecto = sCodsDirecto & _
                                                ",CodigoPartido=POB_" & String.Format("{0:00000}", idCompe) _
                                                             & "_" & String.Format("{0:00}", idCal) & ".Xml"
                End If


            Case 9, 109, 11, 10

                sCodsDirecto = "idCompe=" & Trim(idCompe)

                If idDirecto > 0 Then

                    sCodsDirecto = sCodsDirecto & _
                                                ",CodigoPartido=POB_" & String.Format("{0:00000}", idCompe) _
                                                             & "_" & String.Format("{0:00}", idCal) & ".Xml"

                End If

            Case 3, 103, 4, 104

                sCodsDirecto = "idCompe=" & Trim(idCompe)

                If idDirecto > 0 Then

                    ' This group builds the file code from phase, round and both teams. For
                    ' example, idCompe 42, CodFase 1, Jornada 7, idEquipoLoc 15 and idEquipoVis
                    ' 230 give "POB_00042_01_07_00015_00230.Xml".
                    sCodsDirecto = sCodsDirecto & _
                                                ",CodigoPartido=POB_" & String.Format("{0:00000}", idCompe) _
                                                             & "_" & String.Format("{0:00}", CodFase) _
                                                             & "_" & String.Format("{0:00}", Jornada) _
                                                             & "_" & String.Format("{0:00000}", idEquipoLoc) _
                                                             & "_" & String.Format("{0:00000}", idEquipoVis) _
                                                             & ".Xml"
                End If

            Case Else

                sCodsDirecto = "idCompe=" & Trim(idCompe)

        End Select

        ' Asignamos la variable de retorno de la funcion.
        GetCodigosDirecto = sCodsDirecto

    End Function
    ''' <summary>
    ''' Reads the OMO entries of the connection configuration file into strOMO. Each OMO node
    ''' overwrites every field, so the last node in the file decides the final values.
    ''' </summary>
    Public Sub OMO_Sacar_Configuracion()

        Dim xmlCnfMySql As XmlDocument = New XmlDocument
        Dim xmlNodeList As XmlNodeList
        Dim xmlNodeListH As XmlNodeList
        Dim eError As Exception
        Dim iOmo, iHijo As Short

        Try
            ' With no resolver, Load does not fetch external DTDs or entities referenced by the
            ' file.
            xmlCnfMySql.XmlResolver = Nothing
            xmlCnfMySql.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
        Catch eError
            ' If the file cannot be loaded, the method returns and strOMO is left unchanged.
            Exit Sub
        End Try

        xmlNodeList = Nothing

        xmlNodeList = xmlCnfMySql.SelectNodes("Configuracion/OMO")

        ' When there are no OMO nodes, the loop body never runs and strOMO keeps its earlier
        ' values.
        For iOmo = 0 To (xmlNodeList.Count - 1)

            ' DEFAULT PARAMETERS
            strOMO.OMO_URL = "http://omo.akamai.elvitra.net"
            strOMO.OMO_User = "<OMO_USER>"
            strOMO.OMO_Password = "<OMO_PASSWORD>"

            ' These reads replace the defaults set just above, so the file values are the ones
            ' kept.
            strOMO.OMO_URL = Trim(xmlNodeList.Item(iOmo).SelectSingleNode("@URL").Value)
            strOMO.OMO_User = Trim(xmlNodeList.Item(iOmo).SelectSingleNode("@USER").Value)
            strOMO.OMO_Password = Trim(xmlNodeList.Item(iOmo).SelectSingleNode("@PWD").Value)
            ' The default uses a plain "&", matching a URI read from the file, which arrives with
            ' "&amp;" already decoded to "&".
            strOMO.OMO_COMPE = "/competition.php?competition=CCC&season_id=SSSS&feed_type=TT&user=OMO_USER&psw=OMO_PASSWORD"
            xmlNodeListH = xmlNodeList.Item(iOmo).ChildNodes
            ' Only child nodes whose ID is "COM" change OMO_COMPE; children with other IDs are
            ' skipped. If there is no COM child, the default template set above stays in place.
            For iHijo = 0 To (xmlNodeListH.Count - 1)
                Select Case Trim(xmlNodeListH.Item(iHijo).SelectSingleNode("@ID").Value)
                    Case "COM"
                        strOMO.OMO_COMPE = Trim(xmlNodeListH.Item(iHijo).SelectSingleNode("@URI").Value)
                End Select
            Next

        Next

        xmlNodeList = Nothing
        xmlCnfMySql = Nothing

    End Sub

End Module
