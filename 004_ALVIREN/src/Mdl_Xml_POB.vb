''' <summary>
''' Writes one match's XML file into the competition's storage folder and then publishes it.
''' Sacar_Datos_Partido must succeed first, because everything written afterwards is read from
''' Datos_PAR and Datos_Compe. A one-row table lets GetCodigoPartido derive the file name. The file
''' gets a DG node of general data and one node per team, and strDatosEnvio is loaded with the same
''' identifiers for the sending step. The finished file is checked against the expected node list
''' and then handed to SalvarFicheroAEnviar or copied to the online folder, depending on the online
''' directory setting.
''' </summary>
Module Mdl_Xml_POB

    ''' <summary>
    ''' Match detail of one match (COM + IDCAL): general data, and for each team its system, kit
    ''' and whether its squad is confirmed. The file is named by GetCodigoPartido (POP_ for
    ''' football). Returns 0 on success, -2005 when the match is not in Calendario, -9999 when the
    ''' node check fails, -2003 when the copy fails, -3000 for any exception while writing, or the
    ''' code from SalvarFicheroAEnviar.
    ''' </summary>
    Public Function POB_Preparar(ByRef sMensaje As String) As Short

        Dim RsMysql As New DataTable
        Dim sDirectorio As String

        ' This is the success default; the code changes only through the explicit returns and
        ' assignments below.
        POB_Preparar = 0

        ' When the lookup fails, -2005 is returned before any file is opened, so no partial XML is
        ' left behind.
        If Not Mdl_Generales.Sacar_Datos_Partido(Datos_Param.iCom, Datos_Param.idCal) Then
            sMensaje = "NO EXISTE PARTIDO EN CALENDARIO ID=" & Datos_Param.idCal.ToString
            Return -2005
        End If

        ' GetCodigoPartido reads the row's teams, phase, round and match id.
        For Each sColumna As String In {"idCal", "CodFase", "Jornada", "idLoc", "idVis"}
            RsMysql.Columns.Add(sColumna, GetType(Integer))
        Next
        RsMysql.Rows.Add(Datos_PAR.idCal, Datos_PAR.idFas, Datos_PAR.idJor, Datos_PAR.idLoc, Datos_PAR.idVis)
        ' The code plus ".Xml" is reused as FN, FG and the send name, so all three name the file
        ' that is actually on disk.
        sFichero_XML = Mdl_Generales.GetCodigoPartido(Datos_Param.iCom, Datos_Compe.idDeporte, RsMysql.Rows(0)) & ".Xml"

        ' Pads the competition id to five digits, so iCom 42 gives "00042\". Unidad_Almacen is
        ' prefixed separately whenever the full path is built.
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        Try
            ' Opening with append False overwrites any earlier file for this match, and UTF-8
            ' matches the encoding the prolog declares.
            streamWriter = New IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<Partido>")

            ' --- DG .........................................................
            sLinea = "<DG ID=""" + String.Format("{0:00000}", Datos_Param.iCom) & """"
            sLinea += " DES=""" + Mdl_Generales.ANSI_To_UTF8(Datos_Compe.nbCompe) & """"
            sLinea += " DEP=""" + Trim(CStr(Datos_Compe.idDeporte)) + """"
            sLinea += " TCOM=""" + Trim(CStr(Datos_Compe.idTipoCompe)) + """"
            sLinea += " IDPAR=""" + Trim(Datos_PAR.idCal) & """"
            sLinea += " Jn=""" + Trim(Datos_PAR.idJor) + """"
            ' Pads the phase to two digits, so 3 becomes "03".
            sLinea += " Fa=""" + Format(Datos_PAR.idFas, "00") + """"
            sLinea += " Gr=""" + UCase(Trim(Datos_PAR.Grupo)) + """"
            ' Characters 1–4, 5–6 and 7–8 of sFec are joined with slashes. sHor is split after two
            ' characters, so "2130" becomes "21:30".
            sLinea += " Fch=""" & Mid(Datos_PAR.sFec, 1, 4) & "/" & Mid(Datos_PAR.sFec, 5, 2) & "/" & Mid(Datos_PAR.sFec, 7, 2) & """"
            sLinea += " HO=""" & Mid(Datos_PAR.sHor, 1, 2) & ":" & Mid(Datos_PAR.sHor, 3, 2) & """"
            sLinea += " EP=""" + Trim(Datos_PAR.idEstado) + """"
            sLinea += " GL=""" + Trim(Datos_PAR.iResLoc) + """"
            sLinea += " GV=""" + Trim(Datos_PAR.iResVis) + """"
            sLinea += " Est=""" + Mdl_Generales.ANSI_To_UTF8(Trim(Datos_PAR.nbEstadio)) & """"
            sLinea += " NES=""" & Trim(Datos_PAR.idEstadio) & """"
            sLinea += " FN=""" & sFichero_XML & """"
            sLinea += " FG=""" & sFichero_XML & """"
            sLinea += " TS=""" & Now.ToString("yyyyMMddHHmmss") & """"
            sLinea += "></DG>"
            streamWriter.WriteLine(vbTab & sLinea)

            ' Resetting first keeps any field from a previous send out of this one.
            Mdl_Envios.ResetStrArchivoEnviar()
            strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
            strDatosEnvio.nbServicio = sFichero_XML
            strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
            strDatosEnvio.idCompe = Datos_Compe.idCompe
            strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
            strDatosEnvio.idTemp = Datos_Compe.Temporada
            strDatosEnvio.idDep = Datos_Compe.idDeporte
            strDatosEnvio.idLoc = Datos_PAR.idLoc
            strDatosEnvio.idVis = Datos_PAR.idVis
            strDatosEnvio.FG = sFichero_XML
            strDatosEnvio.FN = sFichero_XML
            ' Concatenates the competition id and calendar id as text with no separator.
            strDatosEnvio.ValdeGameId = Trim(Datos_Compe.idCompe) & Trim(Datos_PAR.idCal)
            strDatosEnvio.ValdeMatchDay = Trim(Datos_PAR.idJor)

            ' --- Equipos: sistema, equipacion (colores por prenda) y convocatoria ----------
            For Each oEquipo In {New With {.Nodo = "EquipoLocal", .idEquipo = Datos_PAR.idLoc, .nbEquipo = Datos_PAR.nbLoc},
                                 New With {.Nodo = "EquipoVisitante", .idEquipo = Datos_PAR.idVis, .nbEquipo = Datos_PAR.nbVis}}
                ' These calls set the Datos_Equipo_* values and array_Equipacion that are read
                ' just below. They therefore run once per team, and each team's line is built
                ' before the next team's calls.
                Mdl_Generales.Get_Datos_Equipos_Temporadas(Datos_Param.iCom, oEquipo.idEquipo)
                Mdl_Generales.Get_Datos_Equipaciones(oEquipo.idEquipo, Datos_Equipo_idEquipacion)
                sLinea = "<" & oEquipo.Nodo
                sLinea += " Nb=""" + Mdl_Generales.ANSI_To_UTF8(Trim(oEquipo.nbEquipo)) & """"
                sLinea += " CE=""" + String.Format("{0:00000}", oEquipo.idEquipo) & """"
                sLinea += " SIS=""" & Trim(Datos_Equipo_idSistema) & """"
                sLinea += " EQP=""" & Trim(Datos_Equipo_idEquipacion) & """"
                sLinea += " CONV=""" & Trim(Datos_Equipo_Convocatoria) & """"
                ' Writes four colour attributes, COL0 to COL3, from indexes 0 to 3 of
                ' array_Equipacion.
                For j As Integer = 0 To 3
                    sLinea += " COL" & Trim(j) & "=""" & Trim(array_Equipacion(j)) & """"
                Next
                sLinea += "></" & oEquipo.Nodo & ">"
                streamWriter.WriteLine(vbTab & sLinea)
            Next

            streamWriter.WriteLine("</Partido>")
            streamWriter.Flush()
            ' The writer must be closed before Comprobar_Nodos_Xml reads the file back from disk.
            streamWriter.Close()
            streamWriter = Nothing

            sMensaje = Mdl_Generales.Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sNodos_POP_Ini)
            ' A non-empty message means the check failed. The file stays in storage but is not
            ' published.
            If sMensaje <> "" Then Return -9999

            ' A case-insensitive search for "REMOTO" anywhere in Directorio_OnLine selects the
            ' remote send path. Any other value means a local copy.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                POB_Preparar = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
                If POB_Preparar <> 0 Then Return POB_Preparar
            Else
                Try
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Return -2003
                End Try
            End If
            ' Reached only after the file has been written, checked and published.
            bErrorGenerando = False

        Catch ex As Exception
            ' Stores the full exception text, including the stack trace, for the caller.
            sMensaje = ex.ToString
            POB_Preparar = -3000
        End Try

    End Function

End Module
