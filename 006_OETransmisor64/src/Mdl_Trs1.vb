' Picks up files from the online directory, moves each into the Transmitir folder and works out
' which service slot it belongs to, so that the clients of that service can send it. Each file is
' described by the shared record strArchivoEncontrado: BuscarArchivosGS resets it, fills in the
' path and name, moves the file, parses its name and XML header, then looks up or creates a slot
' in arrServicios. arrTransmisiones is a client-by-service grid whose cells record the state of
' each client's sending of each service's file, and it grows together with arrServicios. The other
' routines reset these arrays to their -1/empty sentinels, save the file under a time-based key,
' and delete old files.
Imports System.IO
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Xml

Module Mdl_Trs1

    ''' <summary>
    ''' The steps for each file must run in this order: the record is reset, the move rewrites
    ''' Archivo to the Transmitir path, and the XML is then read from that new path. A lookup result
    ''' of -100 sends the file back to the online folder, so it is tried again on a later call. Any
    ''' other negative result only writes a log line.
    ''' </summary>
    Public Sub BuscarArchivosGS()

        Dim strNombreArchivo As String
        Dim intIdxHandler As Short
        Dim intIndiceSrv As Integer
        Dim ficheroOriginal As String

        For Each foundFile As String In My.Computer.FileSystem.GetFiles(RutaLocal(DirectorioOnLineGs), FileIO.SearchOption.SearchTopLevelOnly, "*.*")

            Call ResetArchivoEncontrado()

            ' Backslashes replace slashes only to find the last separator. Replace keeps the
            ' length, so the position found also cuts the original string correctly:
            ' "D:\in\DCF_1.xml" gives "DCF_1.xml".
            intIdxHandler = InStrRev(Replace(foundFile, "/", "\"), "\")

            If intIdxHandler <> 0 Then
                strNombreArchivo = Mid(foundFile, intIdxHandler + 1)
            Else
                'No hay ruta en el nombre del archivo
                strNombreArchivo = foundFile
            End If

            ' ficheroOriginal keeps this path because MoverArchivoDirReparto overwrites Archivo
            ' with the Transmitir path.
            strArchivoEncontrado.Archivo = foundFile

            'Obtenemos el fichero original
            ficheroOriginal = foundFile

            ' The bare file name, with its extension, becomes the service name and is later
            ' matched against arrServicios without regard to case.
            strArchivoEncontrado.nbServicio = strNombreArchivo

            'Movemos los archivos a Reparto
            If MoverArchivoDirReparto() Then

                Call ObtenerDatosArchivoGS()

                intIndiceSrv = GetIndiceServicio()

                'Encontramos un indice de servcio y meterlo en bucle de TX
                If intIndiceSrv > -1 Then

                    AnadirAColasTransmision(intIndiceSrv, strArchivoEncontrado.Archivo)

                Else

                    If intIndiceSrv = -100 Then 'no hay slots de servicio libres

                        MoverAOnlineDeNuevo(ficheroOriginal)

                    Else

                        'No hay clientes para este servicio
                        WriteLog("No hay clientes para el archivo: " & strNombreArchivo, 0)

                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' The record is shared by every file in a scan, so each field is cleared to stop values from
    ''' the previous file leaking into this one. idTemp is not cleared here.
    ''' </summary>
    Public Sub ResetArchivoEncontrado()

        strArchivoEncontrado.Archivo = ""
        strArchivoEncontrado.ArchivoCopia = ""
        strArchivoEncontrado.ClaveArchivo = ""
        strArchivoEncontrado.FG = ""
        strArchivoEncontrado.FN = ""
        strArchivoEncontrado.idCompe = 0
        strArchivoEncontrado.idCompeUnico = 0
        strArchivoEncontrado.idDep = 0
        strArchivoEncontrado.idLoc = 0
        strArchivoEncontrado.idTabla = 0
        strArchivoEncontrado.idVis = 0
        strArchivoEncontrado.nbServicio = ""
        strArchivoEncontrado.SiglasServicio = ""
        strArchivoEncontrado.SiglasServicioEnHeader = ""
        strArchivoEncontrado.ValdeMatchDay = ""
        strArchivoEncontrado.ValdeGameId = ""

    End Sub

    ''' <summary>
    ''' Moves the file into DiscoBase\Drasara\Transmitir under its bare name, replacing any file of
    ''' that name already there. Archivo is updated only after the move succeeds. If the move fails,
    ''' the result is False and the exception is dropped, so BuscarArchivosGS simply skips the file.
    ''' </summary>
    Public Function MoverArchivoDirReparto() As Boolean

        'Mueves el archivo a la carpeta de reparto para despus repartirlo
        Dim bResult As Boolean = False

        Try
            My.Computer.FileSystem.MoveFile(RutaLocal(strArchivoEncontrado.Archivo), RutaLocal(DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio), True)
            strArchivoEncontrado.Archivo = DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio
            bResult = True
        Catch ex As Exception

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills the service fields from the XML header and then from the file name, which is split on
    ''' "_" after the first ".". Because the name is parsed second, it overrides idCompe. Example:
    ''' "DCF_12_X_5-3.xml" gives the parts DCF,12,X,5-3 (UBound 3), so idCompe becomes 12 and
    ''' idTabla becomes GetIdtabla("5-3") = "5".
    ''' </summary>
    Public Sub ObtenerDatosArchivoGS()

        Dim intIndice As Short
        Dim strParametrosIni() As String
        Dim sParte0_CabeceraServicio As String

        Call ObtenerDatosGeneralesArchivo(strArchivoEncontrado.Archivo)

        intIndice = InStr(strArchivoEncontrado.nbServicio, ".")
        If intIndice <> 0 Then
            sParte0_CabeceraServicio = Mid(strArchivoEncontrado.nbServicio, 1, intIndice - 1)
        Else
            sParte0_CabeceraServicio = strArchivoEncontrado.nbServicio
        End If

        strParametrosIni = Split(sParte0_CabeceraServicio, "_")

        'Obtenemos los datos del servicio
        strArchivoEncontrado.SiglasServicio = strParametrosIni(0) 'posición 0 de la cabecera
        ' SiglasServicio keeps the acronym exactly as it appears in the name. The header copy is
        ' the one rewritten below, so PO2 and PO3 files are both labelled POP.
        strArchivoEncontrado.SiglasServicioEnHeader = strParametrosIni(0)

        'POP por PO3
        If strParametrosIni(0) = "PO3" Then
            strArchivoEncontrado.SiglasServicioEnHeader = "POP"
        End If

        'POP por PO2
        If strParametrosIni(0) = "PO2" Then
            strArchivoEncontrado.SiglasServicioEnHeader = "POP"
        End If

        Try
        ' Names with one to three parts, or with more than six, leave the record as the XML set
        ' it. Assigning text to numeric fields converts it implicitly, so a non-numeric part
        ' throws an exception and is logged by the Catch below.
        Select Case UBound(strParametrosIni)
            Case 0

            Case 1

            Case 2

            Case 3

                strArchivoEncontrado.idCompe = strParametrosIni(1) 'posición 1 de la cabecera

                Select Case strParametrosIni(0)

                    Case "DCF", "OCF", "DCO"   '( DCF Datacomp, OCF Elvitra, DCO Datacomp)

                        strArchivoEncontrado.idTabla = GetIdtabla(strParametrosIni(3))

                    Case "AGE"

                        strArchivoEncontrado.idTabla = Trim(strParametrosIni(2))

                End Select

            Case 4

                Select Case strParametrosIni(0)

                    Case "POB"                 'Ojo, ahora chafado
                        strArchivoEncontrado.idLoc = 0
                        strArchivoEncontrado.idVis = 0

                    Case "AGE"

                        strArchivoEncontrado.idTabla = Trim(strParametrosIni(2))

                    Case Else

                        strArchivoEncontrado.idTabla = GetIdtabla(strParametrosIni(3)) 'posición 3 de la cabecera
                        strArchivoEncontrado.idLoc = strParametrosIni(4)  'posición 4 de la cabecera

                End Select

            ' With six parts, idTabla is not taken from the name, and the acronym plays no part.
            Case 5

                strArchivoEncontrado.idLoc = strParametrosIni(4)  'posición 4 de la cabecera
                strArchivoEncontrado.idVis = strParametrosIni(5)  'posición 5 de la cabecera

        End Select
        Catch ex As Exception
            WriteLog("ObtenerDatosArchivoGS, ERROR: nombre de archivo no válido: " & strArchivoEncontrado.nbServicio & ". ERROR: " & ex.ToString(), 0)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the slot index for the current file. -1 means there are no clients, or that
    ''' CheckIfExistenServicios returned a value other than 0 or 1. -100 means no slot could be had.
    ''' An existing slot with the same name is reused, and if several slots match, the last one
    ''' wins. Otherwise, when CheckIfExistenServicios returns 0, the first slot with an empty name
    ''' is taken; when every slot is active, the arrays are grown by ten before a slot is taken.
    ''' </summary>
    Public Function GetIndiceServicio() As Integer

        Dim intIndex As Integer = -1
        Dim intIndexSrv As Short = -1
        Dim I As Short
        Dim intRes As Integer

        'Intentamos localizar alguno libre
        For I = 0 To NumeroMaximoServicios - 1

            If UCase(arrServicios(I).nbServicio) = UCase(strArchivoEncontrado.nbServicio) Then

                intIndex = I
                BuscarClientesNoActivosParaServicio(I)

            End If

        Next

        If intIndex = -1 Then

            intRes = CheckIfExistenServicios()

            If intRes = 0 Then

                If NumeroMaximoServicios > NumeroServiciosActivos Then

                    For I = 0 To NumeroMaximoServicios - 1

                        ' A slot is free when its name is "", which is the state
                        ' ResetElementoArrayServicios leaves it in.
                        If UCase(arrServicios(I).nbServicio) = "" Then

                            'Creamos el servicio en array Servicios
                            CopiarDatosServicioArrayServicios(I)

                            'Añadir en array servicios un nuevo servicio y hacer que apunte el indice de servicio
                            intIndexSrv = I
                            intIndex = I

                            NumeroServiciosActivos += 1
                            Exit For

                        End If
                    Next

                Else

                    Try
                        ' The new slots start at the old NumeroMaximoServicios, which is why that
                        ' old value is both the slot taken and the start of the range reset below.
                        ' The count is raised by ten only after every step succeeds.
                        ReDim Preserve arrServicios(NumeroMaximoServicios + 10)
                        ' Every client needs a column for each of the new services too.
                        ReDim Preserve arrTransmisiones(UBound(arrTransmisiones, 1), NumeroMaximoServicios + 10)
                        InicializarArrayTransmisiones(0, NumeroMaximoClientes - 1, NumeroMaximoServicios, NumeroMaximoServicios + 10 - 1)

                        InicializarArrayServicios(NumeroMaximoServicios, NumeroMaximoServicios + 10 - 1)

                        'Creamos el servicio en array Servicios
                        CopiarDatosServicioArrayServicios(NumeroMaximoServicios)

                        'Añadir en array servicios un nuevo servicio y hacer que apunte el indice de servicio
                        intIndexSrv = NumeroMaximoServicios
                        intIndex = NumeroMaximoServicios

                        NumeroMaximoServicios += 10
                        NumeroServiciosActivos += 1

                    Catch ex As System.Exception
                        ' If the resize or the reset fails, the result becomes -100, which puts
                        ' the file back in the online folder.
                        intIndex = -100
                    End Try

                End If

                'Procesaremos los clientes que ya le pueden estar sirviendo
                BuscarClientesParaServicioNuevo(intIndexSrv)

            Else

                'Err
                Select Case intRes

                    Case -1
                        intIndex = -1

                    Case 1
                        intIndex = -100

                End Select

            End If

        End If

        Return intIndex

    End Function

    ''' <summary>
    ''' Fills one slot from the current file's record, with Archivo fixed to the Transmitir path.
    ''' ClaveArchivo is left untouched here and is set later when the file is saved.
    ''' </summary>
    Public Sub CopiarDatosServicioArrayServicios(indice As Short)

        arrServicios(indice).Archivo = DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio
        arrServicios(indice).idCompe = strArchivoEncontrado.idCompe
        arrServicios(indice).idCompeUnico = strArchivoEncontrado.idCompeUnico
        arrServicios(indice).idDep = strArchivoEncontrado.idDep
        arrServicios(indice).idLoc = strArchivoEncontrado.idLoc
        arrServicios(indice).idTabla = strArchivoEncontrado.idTabla
        arrServicios(indice).idTemp = strArchivoEncontrado.idTemp
        arrServicios(indice).idVis = strArchivoEncontrado.idVis
        arrServicios(indice).nbServicio = strArchivoEncontrado.nbServicio
        arrServicios(indice).SiglasServicio = strArchivoEncontrado.SiglasServicio
        arrServicios(indice).SiglasServicioEnHeader = strArchivoEncontrado.SiglasServicioEnHeader
        arrServicios(indice).FN = strArchivoEncontrado.FN
        arrServicios(indice).FG = strArchivoEncontrado.FG
        arrServicios(indice).ValdeMatchDay = strArchivoEncontrado.ValdeMatchDay
        arrServicios(indice).ValdeGameId = strArchivoEncontrado.ValdeGameId

    End Sub

    ''' <summary>
    ''' Reads attributes from the first DG element under the document's root element. If the file
    ''' cannot be loaded, or an attribute is missing (SelectSingleNode then returns Nothing), the
    ''' exception is swallowed and any fields already set are kept.
    ''' </summary>
    Public Sub ObtenerDatosGeneralesArchivo(ByVal sXmlFile As String)

        Dim xmlNodeList As Xml.XmlNodeList
        Dim xmlDoc As Xml.XmlDocument

        Try
            xmlDoc = New XmlDocument

            xmlDoc.Load(RutaLocal(sXmlFile))

            xmlNodeList = xmlDoc.SelectNodes("*/DG")

            strArchivoEncontrado.idCompe = Trim(xmlNodeList.Item(0).SelectSingleNode("@ID").Value)
            strArchivoEncontrado.idDep = Trim(xmlNodeList.Item(0).SelectSingleNode("@DEP").Value)
            strArchivoEncontrado.idCompeUnico = Trim(xmlNodeList.Item(0).SelectSingleNode("@IDUNICO").Value)
            strArchivoEncontrado.idTemp = Trim(xmlNodeList.Item(0).SelectSingleNode("@TEMP").Value)
            strArchivoEncontrado.FN = Trim(xmlNodeList.Item(0).SelectSingleNode("@FN").Value)
            strArchivoEncontrado.FG = Trim(xmlNodeList.Item(0).SelectSingleNode("@FG").Value)

            ' For POB and CSF files, the matchday is normalised through CInt, so "05" becomes "5".
            ' With idCompe 12, the game id then becomes "125".
            If Mid(strArchivoEncontrado.FN, 1, 3) = "POB" Then

                'Caso Camp.Id y matchdayid correctos para futbolistas
                strArchivoEncontrado.ValdeMatchDay = Trim(CInt(xmlNodeList.Item(0).Attributes("JN").Value))
                strArchivoEncontrado.ValdeGameId = Trim(strArchivoEncontrado.idCompe) & Trim(CInt(xmlNodeList.Item(0).Attributes("JN").Value))

            End If

            If Mid(strArchivoEncontrado.FN, 1, 3) = "CSF" Then
                'Caso Camp.Id y matchdayid correctos para futbolistas
                strArchivoEncontrado.ValdeMatchDay = Trim(CInt(xmlNodeList.Item(0).Attributes("JOR").Value))
                strArchivoEncontrado.ValdeGameId = Trim(strArchivoEncontrado.idCompe) & Trim(CInt(xmlNodeList.Item(0).Attributes("JOR").Value))

            End If

            xmlNodeList = Nothing

            xmlDoc = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Cuts the text at the first "-": "5-3" gives "5", "-3" gives "", and "7" stays "7". A nonzero
    ''' InStr result counts as True.
    ''' </summary>
    Public Function GetIdtabla(ByVal sParte3_DCF As String) As String

        Dim posicion As Short
        posicion = InStr(sParte3_DCF, "-")
        If posicion Then

            Return Mid(sParte3_DCF, 1, posicion - 1)

        Else

            Return sParte3_DCF

        End If

    End Function

    ''' <summary>
    ''' Builds a list of the client ids whose cell for this service has idServicio &gt; 0, with
    ''' spaces trimmed and the list wrapped in brackets, such as "(3,8,12)". It returns "" when no
    ''' client matches.
    ''' </summary>
    Public Function GetClientesYaActivosConServicio(ByVal indiceServicio As Short) As String

        Dim strClienteString As String = ""
        Dim strCliente As String = ""
        Dim I As Short

        For I = 0 To NumeroMaximoClientes

            If arrTransmisiones(I, indiceServicio).idServicio > 0 Then

                'Encontrado cliente con este servicio
                'Creamos cadena automáticamente
                If strCliente = "" Then

                    strCliente = Trim(arrClientes(I).idCliente)

                Else

                    strCliente += "," & Trim(arrClientes(I).idCliente)

                End If

            End If

        Next

        If strCliente <> "" Then

            strCliente = "(" & strCliente & ")"

        End If

        strClienteString = strCliente

        Return strClienteString

    End Function

    ''' <summary>
    ''' Moves the file from the Transmitir path back to its original path without overwriting. If a
    ''' file of that name has appeared there again, the move fails; the failure is logged and also
    ''' stored as an email through GuardarComoCorreo.
    ''' </summary>
    Public Sub MoverAOnlineDeNuevo(ByVal pathOrigen As String)

        Try
            My.Computer.FileSystem.MoveFile(RutaLocal(strArchivoEncontrado.Archivo), RutaLocal(pathOrigen), False)
        Catch ex As Exception

            WriteLog("ERROR: No se puede copiar el archivo : " & strArchivoEncontrado.Archivo & " a " & pathOrigen & ". ERROR: " & ex.ToString(), 0)
            GuardarComoCorreo(odbcMySql, "Error copiando archivo a directorio Online", "ERROR: No se puede copiar el archivo : " & strArchivoEncontrado.Archivo & " a " & pathOrigen & ". ERROR: " & ex.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Client cells are flagged only if the file was saved under a key. Each cell of this service
    ''' with a nonzero idServicio is marked as updated. A cell in state 0 moves to state 1, and
    ''' cells in any other state keep it.
    ''' </summary>
    Public Sub AnadirAColasTransmision(ByVal indiceServicio As Integer, ByVal FicheroATransmitir As String)

        Dim I As Short

        'Copiamos el archivo en su directorio para que lo vayan cogiendo los hilos respectivos
        If CopiarArchivoADirTrasmision(FicheroATransmitir, indiceServicio) Then

            For I = 0 To NumeroMaximoClientes - 1

                If arrTransmisiones(I, indiceServicio).idServicio <> 0 Then 'Existe servicio

                    'No hay archivo encontrado pero es posible que sí exista servicio
                    arrTransmisiones(I, indiceServicio).bActualizado = True

                    'Desactivado el estado de transmisión, se pondrá el idEstado=1 en el hilo 2
                    If arrTransmisiones(I, indiceServicio).idEstadoTrs = 0 Then
                        arrTransmisiones(I, indiceServicio).idEstadoTrs = 1
                    End If

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Both bounds are inclusive, so a call with 10 and 19 resets ten slots.
    ''' </summary>
    Public Sub InicializarArrayServicios(indiceIni As Short, indiceFin As Short)

        Dim I As Short

        For I = indiceIni To indiceFin

            ResetElementoArrayServicios(I)

        Next

    End Sub

    ''' <summary>
    ''' -1 marks numeric fields as unset and "" marks the slot as free, which is what
    ''' GetIndiceServicio looks for. ClaveArchivo is not cleared.
    ''' </summary>
    Public Sub ResetElementoArrayServicios(indice As Short)

        arrServicios(indice).Archivo = ""
        arrServicios(indice).ArchivoCopia = ""
        arrServicios(indice).idCompe = -1
        arrServicios(indice).idCompeUnico = -1
        arrServicios(indice).idDep = -1
        arrServicios(indice).idLoc = -1
        arrServicios(indice).idTabla = -1
        arrServicios(indice).idTemp = -1
        arrServicios(indice).idVis = -1
        arrServicios(indice).nbServicio = ""
        arrServicios(indice).SiglasServicio = ""
        arrServicios(indice).SiglasServicioEnHeader = ""
        arrServicios(indice).FN = ""
        arrServicios(indice).FG = ""
        arrServicios(indice).ValdeMatchDay = ""
        arrServicios(indice).ValdeGameId = ""

    End Sub

    Public Sub InicializarArrayClientes(indiceIni As Short, indiceFin As Short)

        Dim I As Short

        For I = indiceIni To indiceFin

            ResetElementoArrayClientes(I)

        Next

    End Sub

    ''' <summary>
    ''' Clears a client entry to -1 and empty values. FtpData.iKey is set to 0 rather than -1.
    ''' </summary>
    Public Sub ResetElementoArrayClientes(indice As Short)

        arrClientes(indice).Cliente = ""
        arrClientes(indice).DirectorioTransmision = ""
        arrClientes(indice).Estado = -1
        arrClientes(indice).NivelTrace = -1
        arrClientes(indice).bEmailError = False
        arrClientes(indice).EmailErrorAdd = ""
        arrClientes(indice).FtpData.Directorio = ""
        arrClientes(indice).FtpData.FtpAdd = ""
        arrClientes(indice).FtpData.FtpPassive = -1
        arrClientes(indice).FtpData.TLS = -1
        arrClientes(indice).FtpData.Port = -1
        arrClientes(indice).FtpData.Pwd = ""
        arrClientes(indice).FtpData.User = ""
        arrClientes(indice).FtpData.iKey = 0
        arrClientes(indice).HttpData.Pwd = ""
        arrClientes(indice).HttpData.Url = ""
        arrClientes(indice).HttpData.User = ""
        arrClientes(indice).idCliente = -1
        arrClientes(indice).idTipoProtocolo = -1

    End Sub

    ''' <summary>
    ''' The result is False when the save fails. A failed save is written to the log.
    ''' </summary>
    Public Function CopiarArchivoADirTrasmision(ByVal FicheroATransmitir As String, ByVal indiceServicio As Integer) As Boolean

        ' Builds a key from the local time and the machine id: 8 digits of date (yyyyMMdd), 9 of
        ' time (HHmmss plus milliseconds), and 3 for idMaquina, so machine 7 ends in "007". The
        ' key is 20 characters in all. It is stored on the service slot only after
        ' GuardarArchivoATransmitir returns without an exception.
        Dim strNombreArchivo As String
        Dim pos As Short
        Dim ClaveArchivo As String
        Dim milisecondStr As String
        Dim strFechaAno As String

        Dim bRes As Boolean

        bRes = True

        ' strNombreArchivo is worked out here, but only the full path is passed to the save.
        pos = InStrRev(FicheroATransmitir, "\")
        If pos <> 0 Then
            strNombreArchivo = Mid(FicheroATransmitir, pos + 1)
        Else
            strNombreArchivo = FicheroATransmitir
        End If

        'Guardamos el archivo en la tabla de la base de datos
        Try

            'Necesitamos un string que contenga Año, Mes, día, hora, minuto, segundo, milisegundo y Id maquina
            Dim ahora As DateTime = My.Computer.Clock.LocalTime
            strFechaAno = String.Format("{0:0000}", ahora.Year)
            strFechaAno = strFechaAno & String.Format("{0:00}", ahora.Month)
            strFechaAno = strFechaAno & String.Format("{0:00}", ahora.Day)

            milisecondStr = String.Format("{0:00}", ahora.Hour)
            milisecondStr = milisecondStr & String.Format("{0:00}", ahora.Minute)
            milisecondStr = milisecondStr & String.Format("{0:00}", ahora.Second)
            milisecondStr = milisecondStr & String.Format("{0:000}", ahora.Millisecond)

            ClaveArchivo = strFechaAno & milisecondStr & String.Format("{0:000}", idMaquina)
            Call GuardarArchivoATransmitir(ClaveArchivo, FicheroATransmitir)
            arrServicios(indiceServicio).ClaveArchivo = ClaveArchivo

        Catch ex As Exception
            WriteLog("CopiarArchivoADirTrasmision, ERROR: No se puede guardar el archivo: " & FicheroATransmitir & " en la base de datos. ERROR: " & ex.ToString(), 0)
            bRes = False

        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Resets every cell in the inclusive rectangle of clients by services. An exception is logged
    ''' and ends the loop, which leaves the remaining cells as they were.
    ''' </summary>
    Public Sub InicializarArrayTransmisiones(indiceIni1 As Short, indiceFin1 As Short, indiceIni2 As Short, indiceFin2 As Short)

        Dim I As Short
        Dim J As Short

        Try
            For I = indiceIni1 To indiceFin1
                For J = indiceIni2 To indiceFin2
                    ResetElementoArrayTrasmisiones(I, J)
                Next
            Next
        Catch ex As Exception
            WriteLog(ex.ToString(), 0)
        End Try

    End Sub

    ''' <summary>
    ''' -1 marks each field as unset. Other members of the cell, such as bActualizado, keep their
    ''' values.
    ''' </summary>
    Public Sub ResetElementoArrayTrasmisiones(indice1 As Short, indice2 As Short)

        arrTransmisiones(indice1, indice2).idEstadoTrs = -1
        arrTransmisiones(indice1, indice2).idProducto = -1
        arrTransmisiones(indice1, indice2).idServicio = -1
        arrTransmisiones(indice1, indice2).nReintentos = -1
        arrTransmisiones(indice1, indice2).SegundosDesdeUltimoIntento = -1

    End Sub

    ''' <summary>
    ''' Deletes the files at the top level of szDir whose last write is more than 15 minutes old.
    ''' The age is counted in whole minute boundaries by DateDiff, so a result of 15 keeps the file
    ''' and 16 deletes it. A file that cannot be deleted is skipped without being listed, and the
    ''' deleted names are written to the log in one entry.
    ''' </summary>
    Public Sub BorrarAntiguos(szDir As String)

        Dim strMsg As String

        Dim res As Integer
        Dim FileTime As DateTime
        Dim actualTime As DateTime

        Try
            If My.Computer.FileSystem.DirectoryExists(RutaLocal(szDir)) = True Then

                strMsg = ""

                For Each foundFile As String In My.Computer.FileSystem.GetFiles(RutaLocal(szDir), FileIO.SearchOption.SearchTopLevelOnly, "*.*")

                    ' The clock is read again for each file, so a long scan measures each file
                    ' against the time it is checked.
                    actualTime = My.Computer.Clock.LocalTime

                    FileTime = My.Computer.FileSystem.GetFileInfo(RutaLocal(foundFile)).LastWriteTime()

                    res = DateDiff(DateInterval.Minute, FileTime, actualTime)

                    If res > 15 Then

                        Try
                            My.Computer.FileSystem.DeleteFile(RutaLocal(foundFile))
                            strMsg = strMsg & vbTab & foundFile & "," & vbCrLf
                        Catch ex As Exception

                        End Try

                    End If

                Next

                If strMsg <> "" Then

                    WriteLog("Se han eliminado los siguientes archivos por ser antiguos:" & vbCrLf & strMsg, 1)

                End If

            End If
        Catch ex As Exception

            WriteLog(ex.ToString(), 0)

        End Try

    End Sub

End Module
