' Reads competition, match, team and country data from a database over ODBC and turns it into
' module-level state and XML attribute fragments, and also handles dated log files, folder
' creation and date text. Most functions build a SELECT by concatenation, fill a DataTable through
' an OdbcDataAdapter on the shared connection odbcMysql, log failures with WriteLog and copy the
' first row into globals such as Datos_Compe, Datos_PAR or Datos_JOR. Order matters:
' Sacar_Datos_Competicion fills Datos_Compe, which Get_Atributos_PETA_PGRAL,
' Get_Atributos_NFAS_NJOR_NGRU and CargarAbrJugadoresDataset read. The loaders
' CargarPaisesDataset, CargarAbrJugadoresDataset and Cargar_Array_Datos_Equipo fill the in-memory
' tables that Get_Pais_COI, Get_Abr_Jugador and Get_Array_Datos_Equipos search.
' ComprobarSiCambioDeLog sets FicheroLog, the file that WriteLog appends to.
Imports System.Data.Odbc
Imports System.IO

Module Mdl_Generales
    'CREACION PALARELA DIRECTORIOS PARA CREAR EL PATH
    Public Function Crear_Directorios(ByVal sUnidad As String, ByVal sDirectorio As String) As String
        Dim i As Integer
        Dim sCreacionDir As String
        Dim DUnidad As String
        Dim aDir() As String

        ' Walks sDirectorio one "\" segment at a time under sUnidad and creates each missing level
        ' in turn. It returns "" on success or the text of a failure. A blank sUnidad or
        ' sDirectorio returns "" without touching the disk. Example: sUnidad "c:" and sDirectorio
        ' "\xml\out" check and create c:\xml, then c:\xml\out; the empty segment before the
        ' leading "\" is skipped.
        sCreacionDir = ""
        If Trim(sUnidad) = "" Then
            Return sCreacionDir
        End If

        If Trim(sDirectorio) = "" Then
            Return sCreacionDir
        End If

        aDir = Split(sDirectorio, "\")
        'indicamos la unidad
        DUnidad = sUnidad

        'recorremos el array para crear los subdirectorios
        For i = 0 To aDir.Length - 1
            If Trim(aDir(i)) <> "" Then
                DUnidad = DUnidad & "\" & aDir(i)
                If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(DUnidad)) Then
                    Try
                        Directory.CreateDirectory(RutaLocal(DUnidad))
                    Catch ex As Exception
                        ' A failure does not stop the loop. Deeper levels are still tried, and
                        ' each new failure overwrites the message, so only the last error is
                        ' returned.
                        sCreacionDir = "ERROR AL CREAR DIRECTORIO!!!! " & ex.Message.ToString
                    End Try
                End If
            End If
        Next

        Return sCreacionDir
    End Function

    Public Function Sacar_Datos_Competicion(ByVal iCom As Integer) As Boolean
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim i As Integer

        ' Returns True only when a Competiciones row exists for iCom. The values of that first row
        ' fill the module-level Datos_Compe, which later helpers read for sport, division, season
        ' and ids.
        Sacar_Datos_Competicion = False
        ' Nothing of the previous call's competition is kept.
        Datos_Compe = New tCompe

        sTmp = "SELECT idDeporte, idCompe, nbCompe, nbCompeOficial, Temporada, idTipoCompe, idTipoEquipo, Division, NJornadas, idTipoClasificacion, idCompeUnico,"
        sTmp = sTmp & " idCompeElvitra, idSeasonElvitra, idDirectosElvitra, idTipoEstadio, PuntosGanar, PuntosPerder, PuntosEmpatar, idEstado, idCompeSDAPI FROM Competiciones"
        ' Trim on the Integer gives its text form for the WHERE clause; most numeric filters in
        ' this module are built the same way.
        sTmp = sTmp & " WHERE idCompe = " & Trim(iCom)

        Data_TMP = New DataTable
        Try
            ''''''''''Des_de_la_Web
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            ' A failed query is logged together with its SQL text. The function then returns
            ' False, with Datos_Compe already reset to a new tCompe.
            WriteLog("Sacar_Datos_Competicion, sqlTmp = " & sTmp & ". Err : " & ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            With Data_TMP
                Datos_Compe.idDeporte = .Rows(0).Item("idDeporte")
                Datos_Compe.idCompe = .Rows(0).Item("idCompe")
                Datos_Compe.nbCompe = .Rows(0).Item("nbCompe")
                Datos_Compe.nbCompeOficial = .Rows(0).Item("nbCompeOficial")
                Datos_Compe.Temporada = .Rows(0).Item("Temporada")
                Datos_Compe.idTipoCompe = .Rows(0).Item("idTipoCompe")
                Datos_Compe.idTipoEquipo = .Rows(0).Item("idTipoEquipo")
                Datos_Compe.Division = .Rows(0).Item("Division")
                Datos_Compe.NJornadas = .Rows(0).Item("NJornadas")
                Datos_Compe.idTipoClasificacion = .Rows(0).Item("idTipoClasificacion")       ''' tipo clasificacion
                Datos_Compe.idCompeUnico = .Rows(0).Item("idCompeUnico")
                Datos_Compe.idCompeElvitra = .Rows(0).Item("idCompeElvitra")
                Datos_Compe.idSeasonElvitra = .Rows(0).Item("idSeasonElvitra")
                Datos_Compe.idDirectosElvitra = .Rows(0).Item("idDirectosElvitra")
                Datos_Compe.idTipoEstadio = .Rows(0).Item("idTipoEstadio")
                Datos_Compe.PuntosGanar = .Rows(0).Item("PuntosGanar")
                Datos_Compe.PuntosEmpatar = .Rows(0).Item("PuntosEmpatar")
                Datos_Compe.PuntosPerder = .Rows(0).Item("PuntosPerder")
                Datos_Compe.idEstado = .Rows(0).Item("idEstado")
                ' idCompeSDAPI is the only field in this block that is trimmed as it is copied.
                Datos_Compe.idCompeSDAPI = Trim(.Rows(0).Item("idCompeSDAPI"))
                Sacar_Datos_Competicion = True
            End With
        End If
        Data_TMP = Nothing

        '' Sacar modalidades relacionas con la compe Tipo
        Try

            ' Only sport 10 with Division below 4 gathers its related competitions: every
            ' Competiciones row of sport 10 with Division under 4 in the same Temporada. That set
            ' includes the current competition.
            If Datos_Compe.idDeporte = 10 And Datos_Compe.Division < 4 Then
                sTmp = "SELECT idCompeUnico, Division FROM Competiciones"
                sTmp = sTmp & " WHERE idDeporte = " & Trim(10)
                sTmp = sTmp & " AND Division < 4 "
                sTmp = sTmp & " AND Temporada = " & Trim(Datos_Compe.Temporada)

                Data_TMP = New DataTable
                Try
                    ''''''''''Des_de_la_Web
                    Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                    Adaptador.Fill(Data_TMP)
                    Adaptador.Dispose()
                Catch ex As Exception
                    WriteLog("Sacar_Datos_Competicion, sqlTmp = " & sTmp & ". Err : " & ex.ToString)
                    ' A failure here is logged, and the function leaves at once with the result
                    ' the first query already set. A found competition still returns True, and the
                    ' sport 11 adjustment below is skipped.
                    Exit Function
                End Try
                Adaptador = Nothing

                For i = 0 To Data_TMP.Rows.Count - 1
                    ' A new list starts only while idCompeUnicoRelacionadas is empty (it is cleared
                    ' above with the rest of Datos_Compe). Rows (Division 1, idCompeUnico 5) and (Division
                    ' 2, idCompeUnico 7) give "5,7" and "Cat1"="5"##"Cat2"="7".
                    If Datos_Compe.idCompeUnicoRelacionadas = "" Then
                        Datos_Compe.idCompeUnicoRelacionadas = Trim(Data_TMP.Rows(i).Item("idCompeUnico"))
                        Datos_Compe.ModalidesRelacionadas = """Cat" & Trim(Data_TMP.Rows(i).Item("Division")) & """=""" & Trim(Data_TMP.Rows(i).Item("idCompeUnico")) & """"
                    Else
                        Datos_Compe.idCompeUnicoRelacionadas = Datos_Compe.idCompeUnicoRelacionadas & "," & Trim(Data_TMP.Rows(i).Item("idCompeUnico"))
                        Datos_Compe.ModalidesRelacionadas = Datos_Compe.ModalidesRelacionadas & "##" & """Cat" & Trim(Data_TMP.Rows(i).Item("Division")) & """=""" & Trim(Data_TMP.Rows(i).Item("idCompeUnico")) & """"
                    End If
                Next

                Data_TMP = Nothing
            End If
        Catch ex As Exception
            ' Any other error while building the related lists, such as a value that cannot be
            ' converted, turns the result into False. The fields already copied stay in
            ' Datos_Compe.
            Sacar_Datos_Competicion = False
        End Try

        ' Sport 11 with Division 1 is rewritten to Division 100. Get_Atributos_PETA_PGRAL reads
        ' Division 100 per jornada from CalendarioPruebas, and CargarAbrJugadoresDataset builds no
        ' query for it.
        If Datos_Compe.idDeporte = 11 And Datos_Compe.Division = 1 Then
            'En Autos siempre tiene que llegar la PLAY-OFF
            Datos_Compe.Division = 100
        End If


    End Function

    ''' <summary>
    ''' Finds the newest active edition of a unique competition. Among rows with this idCompeUnico
    ''' and idEstado 0, the highest idCompe sorts first, and its id and name go to iCom and sCom.
    ''' Both ByRef outputs keep the caller's values when nothing matches or the query fails.
    ''' </summary>
    Public Sub Sacar_Nombre_Competicion(ByVal iComUnico As Integer, ByRef iCom As Integer, ByRef sCom As String)

        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter

        sTmp = "SELECT idCompe, nbCompe FROM Competiciones"
        sTmp = sTmp & " WHERE idCompeUnico = " & Trim(iComUnico)
        sTmp = sTmp & "   AND idEstado = 0"
        sTmp = sTmp & " ORDER BY idCompe DESC"
        Data_TMP = New DataTable

        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            'grabar log
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            iCom = Data_TMP.Rows(0).Item("idCompe")
            sCom = Data_TMP.Rows(0).Item("nbCompe")
        End If
        Data_TMP = Nothing
    End Sub

    'SACAR LOS RESULTADOS ACUMULADOS DE UNA JORNADA 
    Public Function Sacar_Datos_Partido(ByVal iCom As Integer, ByVal idCal As Integer) As Boolean
        Dim sTmp As String
        Dim Adaptador As OdbcDataAdapter
        Dim Data_PARTIDOS As DataTable
        Dim row As DataRow

        ' Copies the first matching Calendario row into the module-level Datos_PAR and returns
        ' True. Datos_PAR is not cleared first, so when no row matches it still holds the previous
        ' match, and only the False result tells the caller.
        Sacar_Datos_Partido = False

        sTmp = "SELECT codFase"
        sTmp = sTmp & ", Jornada"
        sTmp = sTmp & ", Grupo"
        sTmp = sTmp & ", idCal"
        sTmp = sTmp & ", idLoc"
        sTmp = sTmp & ", idVis"
        sTmp = sTmp & ", nbLoc"
        sTmp = sTmp & ", nbVis"
        sTmp = sTmp & ", PaisLoc"
        sTmp = sTmp & ", PaisVis"
        sTmp = sTmp & ", Fecha"
        sTmp = sTmp & ", Hora"
        ' Stadium columns come through a LEFT OUTER JOIN. A match without a stadium therefore gets
        ' idEstadio 0, an empty name and an empty capacity instead of nulls.
        sTmp = sTmp & ", IFNULL(EST.idEstadio,0) as idEstadio"
        sTmp = sTmp & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
        sTmp = sTmp & ", IFNULL(Capacidad,'') AS Capacidad"
        sTmp = sTmp & ", GSDirecto"
        ' A null list of channel ids becomes ",," rather than null.
        sTmp = sTmp & ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"
        'Sacar las Televisiones del calendario
        sTmp = sTmp & ", PuestoFinal"
        sTmp = sTmp & ", idLoc2"
        sTmp = sTmp & ", idVis2"
        sTmp = sTmp & ", nbLoc2"
        sTmp = sTmp & ", nbVis2"
        sTmp = sTmp & ", PaisLoc2"
        sTmp = sTmp & ", PaisVis2"
        sTmp = sTmp & ", idEquipoLoc"
        sTmp = sTmp & ", idEquipoVis"
        sTmp = sTmp & ", idCalElvitra"
        sTmp = sTmp & ", idEstado"

        sTmp = sTmp & ", ResLoc"
        sTmp = sTmp & ", ResVis"

        ' Both joins are outer joins, so a match row is returned even when it has no stadium or no
        ' channel. A pair of idCompe and idCal picks at most the one match the caller asked for.
        sTmp = sTmp & " FROM Calendario CAL"
        sTmp = sTmp & " LEFT OUTER JOIN Estadios EST ON EST.idEstadio = CAL.idEstadio"
        sTmp = sTmp & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
        ' These conditions sit in the ON clause, not in WHERE. A channel that fails them only
        ' blanks the joined Televisiones columns and never drops the match row.
        sTmp = sTmp & "                                 AND TV.idClase = " & Trim(1)        'Para sacar las Tv que llegan por el XML de partidos
        sTmp = sTmp & "                                 AND TV.idCategoria = " & Trim(1)   'potencial > 0 solamente
        sTmp = sTmp & " WHERE idCompe = " & Trim(iCom)
        sTmp = sTmp & "   AND idCal = " & Trim(idCal)
        Data_PARTIDOS = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_PARTIDOS)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_PARTIDOS.Rows.Count > 0 Then
            row = Data_PARTIDOS.Rows(0)
            With row
                Datos_PAR.idEstado = .Item("idEstado")
                Datos_PAR.iResLoc = .Item("ResLoc")
                Datos_PAR.iResVis = .Item("ResVis")

                Datos_PAR.idCal = .Item("idCal")
                Datos_PAR.idFas = .Item("codFase")
                Datos_PAR.idJor = .Item("Jornada")
                Datos_PAR.Grupo = .Item("Grupo")
                Datos_PAR.idLoc = .Item("idLoc")
                Datos_PAR.idVis = .Item("idVis")
                Datos_PAR.nbLoc = .Item("nbLoc")
                Datos_PAR.nbVis = .Item("nbVis")
                Datos_PAR.sPaisL = .Item("PaisLoc")
                Datos_PAR.sPaisV = .Item("PaisVis")
                Datos_PAR.sFec = .Item("Fecha")
                Datos_PAR.sHor = .Item("Hora")
                Datos_PAR.idEstadio = .Item("idEstadio")
                Datos_PAR.nbEstadio = .Item("nbEstadio")
                Datos_PAR.sCapaEstadio = .Item("Capacidad")
                Datos_PAR.iGSDirecto = .Item("GSDirecto")
                Datos_PAR.sListaTV = .Item("idsTelevisiones")
                Datos_PAR.iPuestoFinal = .Item("PuestoFinal")
                Datos_PAR.idLoc2 = .Item("idLoc2")
                Datos_PAR.idVis2 = .Item("idVis2")
                Datos_PAR.nbLoc2 = .Item("nbLoc2")
                Datos_PAR.nbVis2 = .Item("nbVis2")
                Datos_PAR.sPaisL2 = .Item("PaisLoc2")
                Datos_PAR.sPaisV2 = .Item("PaisVis2")
                Datos_PAR.idEquipoLoc = .Item("idEquipoLoc")
                Datos_PAR.idEquipoVis = .Item("idEquipoVis")
                Datos_PAR.idCalElvitra = .Item("idCalElvitra")
            End With
            Sacar_Datos_Partido = True
        End If
        Data_PARTIDOS = Nothing

    End Function

    'COMPROBAR QUE TENDRAN TODOS LOS NODOS xml LA MISMA CUENTA DE ABRENES ABRE y CIERRA
    Public Function Comprobar_Nodos_Xml(ByVal sFic As String, ByVal sNodosIni As String) As String
        Dim sNodosFin As String
        Dim sTmp As String
        Dim iTmp As Integer
        Dim sLinea As String
        Dim sError As String
        Dim aNodosIni() As String
        Dim aNodosFIN() As String
        Dim aNodosIniCOUNT() As Integer
        Dim aNodosFinCOUNT() As Integer
        Dim i As Short
        Dim iNroNodos As Short
        Dim Lectura_Archivo As StreamReader
        Dim bFinNodo As Boolean

        ' sNodosIni is a comma-separated list of opening-tag texts such as "<Partido,<Equipo".
        ' Putting "/" after each "<" gives the closing list "</Partido,</Equipo", so both arrays
        ' line up by index.
        sNodosFin = Replace(sNodosIni, "<", "</")
        sError = ""

        'Cargamos las tablas con los nodos de entrada
        aNodosIni = Split(sNodosIni, ",")
        aNodosFIN = Split(sNodosFin, ",")
        ReDim aNodosIniCOUNT(aNodosIni.Length)
        ReDim aNodosFinCOUNT(aNodosFIN.Length)

        ' The whole file is read at once as UTF-8, and a byte order mark may override that
        ' encoding. An error opening the file is not caught here and reaches the caller.
        Lectura_Archivo = New StreamReader(RutaLocal(sFic), System.Text.Encoding.UTF8, True)
        sLinea = Lectura_Archivo.ReadToEnd()
        Lectura_Archivo.Close()

        iNroNodos = CShort(aNodosIni.Length - 1)
        For i = 0 To iNroNodos
            aNodosIniCOUNT(i) = 0
        Next

        iNroNodos = CShort(aNodosIni.Length - 1)
        For i = 0 To iNroNodos
            bFinNodo = False
            sTmp = sLinea
            ' Counts hits by searching, then cutting the text past the hit and searching again
            ' until InStr returns 0. Each tag starts from its own fresh copy of the full file
            ' text, so tags do not consume each other's matches.
            Do While Not bFinNodo
                iTmp = InStr(sTmp, aNodosIni(i))
                If iTmp = 0 Then
                    bFinNodo = True
                    Exit Do
                Else
                    sTmp = Mid(sTmp, iTmp + Len(aNodosIni(i)) + 1)
                    aNodosIniCOUNT(i) = aNodosIniCOUNT(i) + 1
                End If
            Loop
        Next

        iNroNodos = CShort(aNodosFIN.Length - 1)
        For i = 0 To iNroNodos
            aNodosFinCOUNT(i) = 0
        Next
        iNroNodos = CShort(aNodosFIN.Length - 1)
        For i = 0 To iNroNodos
            bFinNodo = False
            sTmp = sLinea
            Do While Not bFinNodo
                iTmp = InStr(sTmp, aNodosFIN(i))
                If iTmp = 0 Then
                    bFinNodo = True
                    Exit Do
                Else
                    sTmp = Mid(sTmp, iTmp + Len(aNodosFIN(i)) + 1)
                    aNodosFinCOUNT(i) = aNodosFinCOUNT(i) + 1
                End If
            Loop
        Next

        ' Only the first tag whose opening and closing counts differ is reported, and an empty
        ' return means every pair matched. Example: three "<Equipo" and two "</Equipo" give a
        ' message naming both tags with 3 and 2.
        iNroNodos = CShort(aNodosIni.Length - 1)
        For i = 0 To iNroNodos
            If aNodosIniCOUNT(i) <> aNodosFinCOUNT(i) Then
                sError = "Nodo " & aNodosIni(i) & " aparece " & Trim(aNodosIniCOUNT(i)) & " veces DISTINTO de " & aNodosFIN(i) & " aparece " & Trim(aNodosFinCOUNT(i))
                Exit For
            End If
        Next

        Comprobar_Nodos_Xml = sError

    End Function

    ''' <summary>
    ''' Appends one line, prefixed with the time of day, to the file named by FicheroLog. It uses VB
    ''' file number 10, opened and closed on each call. Any error while writing is swallowed, so a
    ''' logging problem does not stop the caller.
    ''' </summary>
    Public Sub WriteLog(ByVal Texto As String)
        Dim clkStr As String
        clkStr = TimeOfDay

        Try
            FileOpen(10, RutaLocal(FicheroLog), OpenMode.Append)
            PrintLine(10, Trim(clkStr) & ": " & Texto)
            FileClose(10)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the machine name, or "" if reading it throws.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String
        Try
            Leer_Nombre_Maquina = My.Computer.Name
        Catch ex As Exception
            Leer_Nombre_Maquina = ""
        End Try
    End Function

    Public Function Get_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim sTmp As String
        Dim row As DataRow
        Dim Data_TMP As DataTable
        Dim Adaptador As Odbc.OdbcDataAdapter

        ' The result starts blank, with empty texts and coach id 0. A missing team or a failed
        ' query returns these values rather than a partly filled record.
        Get_Datos_Equipos.nbEquipo = ""
        Get_Datos_Equipos.abrEquipo = ""
        Get_Datos_Equipos.Pais = ""
        Get_Datos_Equipos.PaisCOI = ""
        Get_Datos_Equipos.idEntrenador = 0
        Get_Datos_Equipos.nbEntrenador = ""

        sTmp = "SELECT nbEquipo"
        sTmp = sTmp & ", abrEquipo"
        sTmp = sTmp & ", EQU.Pais as Pais"
        ' Country code and coach name come from LEFT OUTER JOINs and default to "" when the team
        ' has no match in Paises or Entrenadores.
        sTmp = sTmp & ", IFNULL(PaisINT,'') as PaisCOI"
        sTmp = sTmp & ", EQU.idEntrenador as idEntrenador"
        sTmp = sTmp & ", IFNULL(nbEntrenador,'') as nbEntrenador"
        sTmp = sTmp & " FROM Equipos EQU"
        sTmp = sTmp & " LEFT OUTER JOIN Paises PAI ON PAI.Pais = EQU.Pais"
        sTmp = sTmp & " LEFT OUTER JOIN Entrenadores ENT ON ENT.idEntrenador = EQU.idEntrenador"
        sTmp = sTmp & " WHERE idEquipo = " & Trim(idEquipo)

        Data_TMP = New DataTable
        Try
            Adaptador = New Odbc.OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            row = Data_TMP.Rows(0)
            With row
                Get_Datos_Equipos.nbEquipo = Trim(.Item("nbEquipo"))
                Get_Datos_Equipos.abrEquipo = Trim(.Item("abrEquipo"))
                Get_Datos_Equipos.Pais = Trim(.Item("Pais"))
                Get_Datos_Equipos.PaisCOI = Trim(.Item("PaisCOI"))
                Get_Datos_Equipos.idEntrenador = Trim(.Item("idEntrenador"))
                Get_Datos_Equipos.nbEntrenador = Trim(.Item("nbEntrenador"))
            End With

        End If

        Data_TMP = Nothing
    End Function

    'CARGA EN MEMORIA LOS EQUIPOS DE LA COMPETICION
    Public Sub Cargar_Array_Datos_Equipo(ByVal iCom As Integer)
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim i As Integer
        Dim Equipo As New claseEqu

        ' Loads every team registered in EquiposTemporadas for the competition into the
        ' module-level list Array_Equipos. Get_Array_Datos_Equipos later searches that list
        ' without running more queries. Each text column is wrapped in IFNULL, so a team missing
        ' from Equipos still gets an entry with empty name, abbreviation and country.
        Try
            sTmp = "SELECT TEM.idEquipo"
            sTmp = sTmp & ", IFNULL(nbEquipo,'') as nbEquipo"
            sTmp = sTmp & ", IFNULL(abrEquipo,'') as abrEquipo"
            sTmp = sTmp & ", IFNULL(EQU.Pais,'') as Pais"
            sTmp = sTmp & ", IFNULL(PaisINT,'') as PaisCOI"
            sTmp = sTmp & " FROM EquiposTemporadas TEM"
            sTmp = sTmp & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = TEM.idEquipo"
            sTmp = sTmp & " LEFT OUTER JOIN Paises  PAI ON PAI.Pais     = EQU.Pais"
            sTmp = sTmp & " WHERE idCompe = " & Trim(iCom)

            Data_TMP = New DataTable
            Try
                Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                Adaptador.Fill(Data_TMP)
                Adaptador.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' This exit comes before Array_Equipos is replaced, so a failed query leaves the
                ' list from the previous call in place.
                Exit Sub
            End Try
            Adaptador = Nothing

            ' A fresh list is made on each call, so teams from an earlier competition are dropped
            ' rather than merged. If copying a row throws, the outer handler swallows it, and the
            ' list keeps only the teams added before that row.
            Array_Equipos = New List(Of claseEqu)
            For i = 0 To Data_TMP.Rows.Count - 1
                Equipo = New claseEqu
                Equipo.idEquipo = Trim(Data_TMP.Rows(i).Item("idEquipo"))
                Equipo.nbEquipo = Trim(Data_TMP.Rows(i).Item("nbEquipo"))
                Equipo.abrEquipo = Trim(Data_TMP.Rows(i).Item("abrEquipo"))
                Equipo.Pais = Trim(Data_TMP.Rows(i).Item("Pais"))
                Equipo.PaisCOI = Trim(Data_TMP.Rows(i).Item("PaisCOI"))
                Array_Equipos.Add(Equipo)
            Next

            Data_TMP = Nothing
        Catch ex2 As Exception

        End Try
    End Sub

    'SACA LOS DATOS DE UN EQUIPO DE LOS CARGADOS EN MEMORIA
    Public Function Get_Array_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim i As Short

        ' Searches the list filled by Cargar_Array_Datos_Equipo, so that Sub must have run first.
        ' The first team with the same idEquipo wins, and with no match the blank record set here
        ' is returned. Coach id and name are always 0 and "" because the list does not hold them.
        Get_Array_Datos_Equipos.nbEquipo = ""
        Get_Array_Datos_Equipos.abrEquipo = ""
        Get_Array_Datos_Equipos.Pais = ""
        Get_Array_Datos_Equipos.PaisCOI = ""
        Get_Array_Datos_Equipos.idEntrenador = 0
        Get_Array_Datos_Equipos.nbEntrenador = ""

        For i = 0 To Array_Equipos.Count - 1
            If Array_Equipos(i).idEquipo = idEquipo Then
                Get_Array_Datos_Equipos.nbEquipo = Trim(Array_Equipos(i).nbEquipo)
                Get_Array_Datos_Equipos.abrEquipo = Trim(Array_Equipos(i).abrEquipo)
                Get_Array_Datos_Equipos.Pais = Trim(Array_Equipos(i).Pais)
                Get_Array_Datos_Equipos.PaisCOI = Trim(Array_Equipos(i).PaisCOI)
                Exit For
            End If
        Next
    End Function

    'SACA EL CODIGO COI DEL PAIS DEL DATASET DE PAISES
    Public Function Get_Pais_COI(ByVal sPais As String) As String
        Dim sCriterio As String
        Dim vecTmp() As DataRow
        Dim mDataTable As DataTable

        ' Searches the in-memory dsPaises table loaded by CargarPaisesDataset, so no query runs
        ' per call. An unknown country returns "". So does a lookup that throws, for example
        ' before the dataset is loaded; that error is logged.
        Get_Pais_COI = ""

        Try
            mDataTable = dsPaises.Tables(0)
            ' Single quotes are doubled for the DataTable.Select filter syntax: a country O'X
            ' becomes the filter Pais = 'O''X'.
            sCriterio = "Pais = '" & Replace(Trim(sPais), "'", "''") & "'"
            vecTmp = mDataTable.Select(sCriterio)
            If vecTmp.Count > 0 Then
                Get_Pais_COI = Trim(vecTmp(0)("PaCoi"))
            End If
        Catch ex As Exception
            WriteLog("Get_Pais_COI, err: " & ex.ToString)
        End Try

    End Function

    'CONSTRUYE EL CODIGO DEL PARTIDO SEGUN EL DEPORTE
    Public Function GetCodigoPartido(ByVal iCom As Long, ByVal iDep As Integer, ByVal wRow As DataRow) As String
        Dim sCodigo As String

        ' Builds a match code whose shape depends on the sport id iDep. Ids are zero-padded to 5
        ' digits and phase and round to 2, while wider values print in full. Example: iCom 123,
        ' CodFase 2, Jornada 5, idLoc 45 and idVis 678 give POP_00123_02_05_00045_00678 for sport
        ' 1 or 101, and the same text with POB_ for a sport not listed.
        sCodigo = ""
        Select Case iDep
            Case 1, 101
                ' Both sides must be set, with ids above 0. Otherwise the code stays "", so a
                ' match whose teams are not yet known gets no code.
                If wRow("idLoc") > 0 And wRow("idVis") > 0 Then
                    sCodigo = "POP_"
                    sCodigo = sCodigo & String.Format("{0:00000}", iCom)
                    sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("CodFase"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("Jornada"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00000}", wRow("idLoc"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00000}", wRow("idVis"))
                End If
            ' These sports get one code per round, with no phase and no teams; the example values
            ' give POB_00123_05.
            Case 10, 11, 9, 109
                sCodigo = "POB_"
                sCodigo = sCodigo & String.Format("{0:00000}", iCom)
                sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("Jornada"))
            ' These sports identify the match by its calendar id instead of the teams; with idCal
            ' 9 the example values give POB_00123_02_05_00009.
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                sCodigo = "POB_"
                sCodigo = sCodigo & String.Format("{0:00000}", iCom)
                sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("CodFase"))
                sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("Jornada"))
                sCodigo = sCodigo & "_" & String.Format("{0:00000}", wRow("idCal"))
            Case Else
                If wRow("idLoc") > 0 And wRow("idVis") > 0 Then
                    sCodigo = "POB_"
                    sCodigo = sCodigo & String.Format("{0:00000}", iCom)
                    sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("CodFase"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00}", wRow("Jornada"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00000}", wRow("idLoc"))
                    sCodigo = sCodigo & "_" & String.Format("{0:00000}", wRow("idVis"))
                End If
        End Select

        Return sCodigo
    End Function

    'CAMBIA EL FORMATO DE UNA FECHA
    'A = año, M = mes, D = dia
    Public Function Formatear_Fechas(ByVal sFechaOrigen As String, ByVal sFormatOrigen As String, ByVal sFormatDestino As String) As String
        Dim sAno As String
        Dim sDia As String = ""
        Dim sMes As String = ""
        Dim sFecha As String
        Dim sFechaDestino As String = ""
        Dim sFormato As String
        Dim aFecha() As String

        sAno = ""
        ' Only the source format has its separators folded to "-", so "A/M/D" and "A.M.D" are read
        ' as "A-M-D". The destination must be one of the eight spellings listed below.
        If sFechaOrigen = "" Then
            Return ""
        End If

        sFecha = sFechaOrigen
        sFecha = Replace(sFecha, "/", "-")
        sFecha = Replace(sFecha, ".", "-")
        sFormato = sFormatOrigen
        sFormato = Replace(sFormato, "/", "-")
        sFormato = Replace(sFormato, ".", "-")

        ' Compact formats are read by fixed position. AMD takes the year from characters 1 to 4,
        ' the month from 5 to 6 and the day from 7 to 8. DMA takes the day from 1 to 2, the month
        ' from 3 to 4 and the year from 5 to 8. An unrecognised source format leaves all three
        ' parts empty.
        Select Case sFormato
            Case "AMD"
                sDia = Mid(sFecha, 7, 2)
                sMes = Mid(sFecha, 5, 2)
                sAno = Mid(sFecha, 1, 4)
            Case "DMA"
                sDia = Mid(sFecha, 1, 2)
                sMes = Mid(sFecha, 3, 2)
                sAno = Mid(sFecha, 5, 4)
            ' Separated formats accept one-digit parts and left-pad them, so parts "7" and "3"
            ' become day "07" and month "03". Input with fewer than three parts throws, and the
            ' error is not caught here.
            Case "A-M-D"
                aFecha = Split(sFecha, "-")
                sDia = aFecha(2).PadLeft(2, "0"c)
                sMes = aFecha(1).PadLeft(2, "0"c)
                sAno = aFecha(0).PadLeft(4, "0"c)
            Case "D-M-A"
                aFecha = Split(sFecha, "-")
                sDia = aFecha(0).PadLeft(2, "0"c)
                sMes = aFecha(1).PadLeft(2, "0"c)
                sAno = aFecha(2).PadLeft(4, "0"c)
        End Select

        ' The result is first built with "-" between parts, and the separator is then swapped to
        ' match the destination. An unknown destination returns "".
        Select Case sFormatDestino
            Case "AMD", "A-M-D", "A/M/D", "A.M.D"
                sFechaDestino = sAno & "-" & sMes & "-" & sDia
            Case "DMA", "D-M-A", "D/M/A", "D.M.A"
                sFechaDestino = sDia & "-" & sMes & "-" & sAno
        End Select

        Select Case sFormatDestino
            Case "AMD", "DMA"
                ' Compact destinations drop the separators, so year, month and day parts yyyy, mm
                ' and dd are joined as yyyymmdd for AMD.
                sFechaDestino = Replace(sFechaDestino, "-", "")
            Case "A/M/D", "D/M/A"
                sFechaDestino = Replace(sFechaDestino, "-", "/")
            Case "A.M.D", "D.M.A"
                sFechaDestino = Replace(sFechaDestino, "-", ".")
        End Select

        Return sFechaDestino
    End Function

    'SUMA DIAS A UNA FECHA Y LA DEVUELVE EN EL FORMATO DE DESTINO
    Public Function Fechas_Sumar_Dias(ByVal sFechaOrigen As String, ByVal iNroDias As Short, ByVal sFormatOrigen As String, ByVal sFormatDestion As String) As String
        Dim iAno As Short
        Dim iDia As Short
        Dim iMes As Short
        Dim sFecha As String
        Dim sFormato As String
        Dim aFecha() As String

        ' Source parsing mirrors Formatear_Fechas but converts each part to a number. A
        ' non-numeric part throws instead of giving empty text.
        If sFechaOrigen = "" Then
            Return ""
        End If

        sFecha = sFechaOrigen
        sFecha = Replace(sFecha, "/", "-")
        sFecha = Replace(sFecha, ".", "-")
        sFormato = sFormatOrigen
        sFormato = Replace(sFormato, "/", "-")
        sFormato = Replace(sFormato, ".", "-")

        Select Case sFormato
            Case "AMD"
                iDia = CShort(Mid(sFecha, 7, 2))
                iMes = CShort(Mid(sFecha, 5, 2))
                iAno = CShort(Mid(sFecha, 1, 4))
            Case "DMA"
                iDia = CShort(Mid(sFecha, 1, 2))
                iMes = CShort(Mid(sFecha, 3, 2))
                iAno = CShort(Mid(sFecha, 5, 4))
            Case "A-M-D"
                aFecha = Split(sFecha, "-")
                iDia = CShort(aFecha(2))
                iMes = CShort(aFecha(1))
                iAno = CShort(aFecha(0))
            Case "D-M-A"
                aFecha = Split(sFecha, "-")
                iDia = CShort(aFecha(0))
                iMes = CShort(aFecha(1))
                iAno = CShort(aFecha(2))
        End Select

        ' DateSerial normalises an overflowing day: day 30 plus 5 in a 30-day month becomes day 5
        ' of the next month, and a negative iNroDias moves back across months the same way. The
        ' Date becomes text in the current culture and is read back as D/M/A, so that culture must
        ' write day, month and year in that order.
        sFecha = DateSerial(iAno, iMes, iDia + iNroDias)
        Return Formatear_Fechas(sFecha, "D/M/A", sFormatDestion)
    End Function

    'SACA LOS ATRIBUTOS PETA Y PGRAL CON LAS PRUEBAS DE LA JORNADA
    Public Function Get_Atributos_PETA_PGRAL() As String
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim i As Integer
        Dim iPrueba As Short
        Dim sPETA As String
        Dim sPGRAL As String

        ' Reads Datos_Compe and Datos_JOR.idJor, so Sacar_Datos_Competicion must have run and the
        ' jornada must be set first. The result is an attribute fragment starting with a space,
        ' ready to append inside an XML start tag, or "" when a query fails.
        Get_Atributos_PETA_PGRAL = ""
        sPGRAL = ""
        sPETA = ""

        Select Case Datos_Compe.idDeporte
            Case 111
                sTmp = "SELECT idPruebaUnico FROM CalendarioPruebas"
                sTmp = sTmp & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sTmp = sTmp & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sTmp = sTmp & "   AND idEstado < 100"
                sTmp = sTmp & " ORDER BY Orden"
                Data_TMP = New DataTable
                Try
                    Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                    Adaptador.Fill(Data_TMP)
                    Adaptador.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                Adaptador = Nothing

                ' Each test id is taken as an absolute value and routed by size: above 100 goes to
                ' PGRAL, and 100 or less goes to PETA, keeping the Orden order. Rows -3, 101 and 5
                ' give PETA="3,5" PGRAL="101".
                For i = 0 To Data_TMP.Rows.Count - 1
                    iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                    If iPrueba > 100 Then
                        If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                        sPGRAL = sPGRAL & Trim(iPrueba)
                    Else
                        If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                        sPETA = sPETA & Trim(iPrueba)
                    End If
                Next
                Data_TMP = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"

            ' For sport 11, only Division 16 and 100 read the current jornada's tests. Other
            ' divisions read the competition's template by idCompeUnico, where ids 0 and 30 are
            ' left out.
            Case 11
                Select Case Datos_Compe.Division
                    Case 16, 100
                        sTmp = "SELECT idPruebaUnico FROM CalendarioPruebas"
                        sTmp = sTmp & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sTmp = sTmp & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                        sTmp = sTmp & "   AND idEstado < 100"
                        sTmp = sTmp & " ORDER BY Orden"
                        Data_TMP = New DataTable
                        Try
                            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                            Adaptador.Fill(Data_TMP)
                            Adaptador.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        Adaptador = Nothing

                        For i = 0 To Data_TMP.Rows.Count - 1
                            iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                            If iPrueba > 100 Then
                                If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                                sPGRAL = sPGRAL & Trim(iPrueba)
                            Else
                                If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                                sPETA = sPETA & Trim(iPrueba)
                            End If
                        Next
                        Data_TMP = Nothing
                        Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"

                    Case Else
                        sTmp = "SELECT idPruebaUnico FROM CalendarioPruebasPlantilla"
                        sTmp = sTmp & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                        sTmp = sTmp & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                        sTmp = sTmp & " ORDER BY Orden"
                        Data_TMP = New DataTable
                        Try
                            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                            Adaptador.Fill(Data_TMP)
                            Adaptador.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        Adaptador = Nothing

                        For i = 0 To Data_TMP.Rows.Count - 1
                            iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                            If iPrueba > 100 Then
                                If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                                sPGRAL = sPGRAL & Trim(iPrueba)
                            Else
                                If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                                sPETA = sPETA & Trim(iPrueba)
                            End If
                        Next
                        Data_TMP = Nothing

                        Select Case Datos_Compe.idDeporte
                            Case 10, 11
                                ' When the template has no test above 100, the general list falls
                                ' back to 101,104.
                                If sPGRAL = "" Then sPGRAL = "101,104"
                        End Select
                        Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"
                End Select

            Case 10
                sTmp = "SELECT idPruebaUnico FROM CalendarioPruebas"
                sTmp = sTmp & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sTmp = sTmp & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sTmp = sTmp & "   AND idEstado < 100"
                sTmp = sTmp & " ORDER BY Orden"
                Data_TMP = New DataTable
                Try
                    Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                    Adaptador.Fill(Data_TMP)
                    Adaptador.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                Adaptador = Nothing

                For i = 0 To Data_TMP.Rows.Count - 1
                    iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                    If iPrueba > 100 Then
                        If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                        sPGRAL = sPGRAL & Trim(iPrueba)
                    Else
                        If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                        sPETA = sPETA & Trim(iPrueba)
                    End If
                Next
                Data_TMP = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"

            ' Unlike the other jornada queries, sports 9 and 109 keep tests of any idEstado.
            Case 9, 109
                sTmp = "SELECT idPruebaUnico FROM CalendarioPruebas"
                sTmp = sTmp & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sTmp = sTmp & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sTmp = sTmp & " ORDER BY Orden"
                Data_TMP = New DataTable
                Try
                    Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                    Adaptador.Fill(Data_TMP)
                    Adaptador.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                Adaptador = Nothing

                For i = 0 To Data_TMP.Rows.Count - 1
                    iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                    If iPrueba > 100 Then
                        If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                        sPGRAL = sPGRAL & Trim(iPrueba)
                    Else
                        If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                        sPETA = sPETA & Trim(iPrueba)
                    End If
                Next
                Data_TMP = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"

            ' Every other sport reads the template by idCompeUnico, which here is also filtered to
            ' idEstado below 100.
            Case Else
                sTmp = "SELECT idPruebaUnico FROM CalendarioPruebasPlantilla"
                sTmp = sTmp & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                sTmp = sTmp & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                sTmp = sTmp & "   AND idEstado < 100"
                sTmp = sTmp & " ORDER BY Orden"
                Data_TMP = New DataTable
                Try
                    Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                    Adaptador.Fill(Data_TMP)
                    Adaptador.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                Adaptador = Nothing

                For i = 0 To Data_TMP.Rows.Count - 1
                    iPrueba = Math.Abs(Data_TMP.Rows(i).Item("idPruebaUnico"))
                    If iPrueba > 100 Then
                        If Trim(sPGRAL) <> "" Then sPGRAL = sPGRAL & ","
                        sPGRAL = sPGRAL & Trim(iPrueba)
                    Else
                        If Trim(sPETA) <> "" Then sPETA = sPETA & ","
                        sPETA = sPETA & Trim(iPrueba)
                    End If
                Next
                Data_TMP = Nothing

                Select Case Datos_Compe.idDeporte
                    Case 10, 11
                        If sPGRAL = "" Then sPGRAL = "101,104"
                End Select
                Get_Atributos_PETA_PGRAL = " PETA=""" & sPETA & """ PGRAL=""" & sPGRAL & """"
        End Select

    End Function

    'SACA LOS ATRIBUTOS NFAS, NJOR y NGRU DE LA COMPETICION
    Public Function Get_Atributos_NFAS_NJOR_NGRU() As String
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim i As Integer
        Dim sFases As String
        Dim sGrupos As String
        Dim sJornadas As String

        Get_Atributos_NFAS_NJOR_NGRU = ""

        ' A competition with a fixed NJornadas is treated as one unnamed phase without a query:
        ' NJornadas 38 gives NFAS="0" NJOR="38" NGRU="0".
        If Datos_Compe.NJornadas <> 0 Then
            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=""0"" NJOR=""" & Trim(Datos_Compe.NJornadas) & """ NGRU=""0"""
        Else
            sFases = ""
            sJornadas = ""
            sGrupos = ""

            sTmp = "SELECT CodFase, NJornadas, TFases, NGrupos FROM CompeticionesFases "
            sTmp = sTmp & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            sTmp = sTmp & " ORDER BY CodFase DESC"

            Data_TMP = New DataTable
            Try
                Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
                Adaptador.Fill(Data_TMP)
                Adaptador.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            Adaptador = Nothing

            ' Phases come highest CodFase first, and the three lists stay parallel by position.
            ' Example rows (CodFase 2, NJornadas 6, TFases 3, NGrupos 0) then (1, 1, 1, 0) give
            ' NFAS="2,1" NJOR="6,1" NGRU="1,0". With no rows, all three attributes are empty.
            For i = 0 To Data_TMP.Rows.Count - 1
                If Trim(sFases) <> "" Then sFases = sFases & ","
                sFases = sFases & Trim(Data_TMP.Rows(i).Item("CodFase"))

                If Trim(sJornadas) <> "" Then sJornadas = sJornadas & ","
                sJornadas = sJornadas & Trim(Data_TMP.Rows(i).Item("NJornadas"))

                If Trim(sGrupos) <> "" Then sGrupos = sGrupos & ","
                ' A phase of type 3 reports at least one group, so its NGrupos 0 is written as 1.
                ' Other types copy NGrupos as stored, including 0.
                Select Case Data_TMP.Rows(i).Item("TFases")
                    Case 3
                        If Data_TMP.Rows(i).Item("NGrupos") = 0 Then
                            sGrupos = sGrupos & "1"
                        Else
                            sGrupos = sGrupos & Trim(Data_TMP.Rows(i).Item("NGrupos"))
                        End If
                    Case Else
                        sGrupos = sGrupos & Trim(Data_TMP.Rows(i).Item("NGrupos"))
                End Select
            Next
            Data_TMP = Nothing

            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=""" & sFases & """ NJOR=""" & sJornadas & """ NGRU=""" & sGrupos & """"
        End If

    End Function

    'SACA EL CAMPO DE LA TABLA DE EQUIPOS que recibe como entrada
    Public Function Get_Atributos_Equipos(ByVal iEqu As Integer, ByVal sCampo As String) As String
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter

        ' Returns the named team column as trimmed text. A missing team, a null value or a failed
        ' query gives "0". sCampo is placed into the SELECT as given, so it has to be a column
        ' name of Equipos.
        Get_Atributos_Equipos = "0"

        sTmp = "SELECT " & sCampo & " FROM Equipos"
        sTmp = sTmp & " WHERE idEquipo = " & iEqu.ToString

        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            If Not IsDBNull(Data_TMP.Rows(0).Item(sCampo)) Then
                Get_Atributos_Equipos = Trim(Data_TMP.Rows(0).Item(sCampo))
            Else
                Get_Atributos_Equipos = "0"
            End If
        Else
            Get_Atributos_Equipos = "0"
        End If
        Data_TMP = Nothing

    End Function

    'SACA LA CONFERENCIA DEL EQUIPO (primera letra del grupo)
    Public Function Ver_Conferencia(ByVal iEqu As Integer) As String
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim sConferencia As String

        sConferencia = ""
        Ver_Conferencia = sConferencia

        sTmp = "SELECT * FROM Equipos "
        sTmp = sTmp & " WHERE idEquipo = " & Trim(iEqu)

        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        ' The conference is the first character of the team's Grupo column. A blank Grupo, a
        ' missing team or a failed query returns "".
        If Data_TMP.Rows.Count > 0 Then
            If Trim(Data_TMP.Rows(0).Item("Grupo")) <> "" Then
                sConferencia = Mid(Data_TMP.Rows(0).Item("Grupo"), 1, 1)
            End If
        End If
        Data_TMP = Nothing

        Ver_Conferencia = sConferencia
    End Function

    Public Sub Cargar_Fases()
        ' The index is the phase code counted back from the final: 1 Final, 2 Semifinales, 3
        ' Cuartos, 4 Octavos, then 5 down to 10 for the 6th to the 1st round. Index 0 has no
        ' title, and Array_Titulos_Fases must have room for index 10.
        Array_Titulos_Fases(10) = "1ª Ronda"
        Array_Titulos_Fases(9) = "2ª Ronda"
        Array_Titulos_Fases(8) = "3ª Ronda"
        Array_Titulos_Fases(7) = "4ª Ronda"
        Array_Titulos_Fases(6) = "5ª Ronda"
        Array_Titulos_Fases(5) = "6ª Ronda"
        Array_Titulos_Fases(4) = "Octavos"
        Array_Titulos_Fases(3) = "Cuartos"
        Array_Titulos_Fases(2) = "Semifinales"
        Array_Titulos_Fases(1) = "Final"
        Array_Titulos_Fases(0) = ""
    End Sub

    Public Sub Get_Sacar_Tipo_de_Fase(ByVal iFas As Short)
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter

        ' The phase fields of Datos_JOR are reset first, so an unknown phase or a failed query
        ' leaves zeros and an empty name rather than the previous phase's data.
        Datos_JOR.idTipoFas = 0
        Datos_JOR.iNroCLF = 0
        Datos_JOR.NGrupos = 0
        Datos_JOR.NVictorias = 0
        Datos_JOR.nbFase = ""
        sTmp = "SELECT TFases, NClasificados, NGrupos, NVictorias, DesFase FROM CompeticionesFases "
        ' The competition comes from Datos_Param.iCom, not from an argument, so it must be set
        ' before the call.
        sTmp = sTmp & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sTmp = sTmp & "   AND codFase = " & Trim(iFas)

        Data_TMP = New DataTable
        Try
            ''''''''Des_desWEB
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Adaptador = Nothing
        If Data_TMP.Rows.Count > 0 Then
            Datos_JOR.idTipoFas = Data_TMP.Rows(0).Item("TFases")
            Datos_JOR.iNroCLF = Data_TMP.Rows(0).Item("NClasificados")
            Datos_JOR.NGrupos = Data_TMP.Rows(0).Item("NGrupos")
            Datos_JOR.NVictorias = Data_TMP.Rows(0).Item("NVictorias")
            Datos_JOR.nbFase = Data_TMP.Rows(0).Item("DesFase")
        End If
        Data_TMP = Nothing
    End Sub

    Public Sub Get_Datos_Equipos_Temporadas(ByVal iCom As Integer, ByVal iEqu As Integer)
        Dim DATA_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim sTmp As String

        ' These are the results for a team with no EquiposTemporadas row in this competition:
        ' system -1, kit 1 and not confirmed.
        Datos_Equipo_idSistema = -1
        Datos_Equipo_idEquipacion = 1
        Datos_Equipo_Convocatoria = 0

        sTmp = "SELECT * FROM EquiposTemporadas"
        sTmp = sTmp & " WHERE idCompe = " & Trim(iCom)
        sTmp = sTmp & "   AND idEquipo = " & Trim(iEqu)

        DATA_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(DATA_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Adaptador = Nothing

        If DATA_TMP.Rows.Count > 0 Then
            Datos_Equipo_idSistema = DATA_TMP.Rows(0).Item("idSistema")
            ' Only a positive kit id replaces the default kit 1.
            If DATA_TMP.Rows(0).Item("idEquipacion") > 0 Then
                Datos_Equipo_idEquipacion = DATA_TMP.Rows(0).Item("idEquipacion")
            End If
            ' Phase and round are packed as phase*100 + round and compared with JorFaseConfirmada,
            ' so phase 2, round 5 gives 205. Datos_PAR must already hold the current match, as set
            ' by Sacar_Datos_Partido.
            If CInt(Datos_PAR.idJor) + (CInt(Datos_PAR.idFas) * 100) = DATA_TMP.Rows(0).Item("JorFaseConfirmada") Then
                Datos_Equipo_Convocatoria = 1
            End If
        End If

        DATA_TMP = Nothing
    End Sub

    Public Sub Get_Datos_Equipaciones(ByVal iEqu As Integer, ByVal iEquipacion As Integer)
        Dim Data_TMP As DataTable
        Dim Adaptador As OdbcDataAdapter
        Dim sTmp As String
        Dim i As Integer

        ' ReDim makes a fresh array with slots 0 to 3 and drops the previous kit's colours, so a
        ' garment missing from the table stays Nothing.
        ReDim array_Equipacion(3)
        sTmp = "SELECT * FROM Equipaciones"
        sTmp = sTmp & " WHERE idEquipo = " & Trim(iEqu)
        sTmp = sTmp & "   AND idEquipacion = " & Trim(iEquipacion)

        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Adaptador = Nothing

        For i = 0 To Data_TMP.Rows.Count - 1
            ' idPrenda picks the slot and must lie between 0 and 3. The colour is stored
            ' upper-case, so "#ff0000" becomes "#FF0000".
            array_Equipacion(Data_TMP.Rows(i).Item("idPrenda")) = UCase(Data_TMP.Rows(i).Item("codColorHtml"))
        Next

        Data_TMP = Nothing
    End Sub

    'SACA LAS ABREVIATURAS DE LOS JUGADORES RELACIONADOS CON LA COMPE
    'La verdad es que Grande DateSet !!!!!!!!!!!!!!!!!
    Public Function Get_Abr_Jugador(idJugador As Integer) As String
        Dim sCriterio As String
        Dim vecTmp() As DataRow
        Dim mDataTable As DataTable

        ' Searches dsJugadoresAbr, loaded by CargarAbrJugadoresDataset. Its query names the player
        ' id column idEquipo, which is why a player id is matched against idEquipo. The first
        ' match wins. A missing player, or a dataset with no table after a failed or empty query,
        ' gives "".
        Get_Abr_Jugador = ""

        Try
            mDataTable = dsJugadoresAbr.Tables(0)
            sCriterio = "idEquipo = " & Trim(idJugador)
            vecTmp = mDataTable.Select(sCriterio)
            If vecTmp.Count > 0 Then
                Get_Abr_Jugador = Trim(vecTmp(0)("abrNombre"))
            End If
        Catch ex As Exception
            WriteLog("GetabrJugador, err: " & ex.ToString)
        End Try

    End Function

    'SACA EL VALOR ASOCIADO A UN CAMPO DE RESULTADO EN UNA RECORD DE RESULTADOS
    Public Function GetCampoResultado(ByVal sParametrosRecord As String, ByVal nbParam As String) As String
        Dim i As Short
        Dim iPosIgual As Short
        Dim sNbCampo As String
        Dim aParam() As String
        Dim sValCampo As String

        ' Parses text shaped like "Name1"="Value1"##"Name2"="Value2", as built for
        ' ModalidesRelacionadas in Sacar_Datos_Competicion. Names are compared without quotes and
        ' without regard to case, and the first match returns its value without quotes. For
        ' "Cat1"="5"##"Cat2"="7" and nbParam cat2, the result is 7. Pieces without "=" are
        ' skipped, and a name that is not found gives "".
        GetCampoResultado = ""
        If sParametrosRecord <> "" Then
            aParam = Split(sParametrosRecord, "##")
            For i = 0 To UBound(aParam)
                ' Only the first "=" splits the name from the value, so a value may itself contain
                ' "=".
                iPosIgual = InStr(aParam(i), "=")
                If iPosIgual <> 0 Then
                    sNbCampo = Trim(Mid(aParam(i), 1, iPosIgual - 1))
                    sNbCampo = Replace(sNbCampo, """", "")
                    sValCampo = Trim(Mid(aParam(i), iPosIgual + 1))
                Else
                    sNbCampo = ""
                    sValCampo = ""
                End If
                If UCase(sNbCampo) = UCase(nbParam) Then
                    GetCampoResultado = Replace(sValCampo, """", "")
                    Exit For
                End If
            Next i
        End If
    End Function


    Public Function GetUltimaJornada(ByVal idCompe As Integer) As Integer
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As Odbc.OdbcDataAdapter

        ' Returns the highest Jornada among this competition's matches with idEstado 7. MAX gives
        ' one null row when none match, so the null check keeps -1 for that case as well as for a
        ' failed query.
        GetUltimaJornada = -1

        sTmp = "SELECT MAX(Jornada) as Jor FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND idEstado = 7"
        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            If Not IsDBNull(Data_TMP.Rows(0).Item("Jor")) Then
                GetUltimaJornada = Data_TMP.Rows(0).Item("Jor")
            End If
        End If
        Data_TMP = Nothing

    End Function

    'SACA EL CAMPO DE LA TABLA DE COMPETICIONES que recibe como entrada
    Public Function GetCampoCompeticion(ByVal idCompe As Integer, ByVal sCol As String) As String
        Dim sTmp As String
        Dim Data_TMP As DataTable
        Dim Adaptador As Odbc.OdbcDataAdapter

        ' Follows the pattern of Get_Atributos_Equipos but reads Competiciones, and no row, a null
        ' value or a failure gives "" instead of "0".
        GetCampoCompeticion = ""

        sTmp = "SELECT " & sCol & " FROM Competiciones WHERE idCompe = " & Trim(idCompe)
        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        If Data_TMP.Rows.Count > 0 Then
            If Not IsDBNull(Data_TMP.Rows(0).Item(sCol)) Then
                GetCampoCompeticion = Trim(Data_TMP.Rows(0).Item(sCol))
            End If
        End If
        Data_TMP = Nothing

    End Function

    Public Function ExecuteSqlSentence(odbcMySqlTmp As OdbcConnection, sqlSentence As String) As String
        Dim cmd As Odbc.OdbcCommand

        ' Runs a statement that returns no rows on the connection the caller passes, which
        ' ExecuteNonQuery needs to be open. The result is "" on success or the full exception
        ' text, so callers test for an empty string instead of catching.
        ExecuteSqlSentence = ""
        Try
            cmd = New Odbc.OdbcCommand(sqlSentence, odbcMySqlTmp)
            Try
                cmd.ExecuteNonQuery()
            Catch exd As Exception
                ExecuteSqlSentence = exd.ToString
            End Try
            cmd = Nothing
        Catch ex As Exception
            ExecuteSqlSentence = ex.ToString
        End Try
    End Function

    'TRATAR EL ACENTO ANSI de los NOMBRES DE EQUIPO, JUGADOR, ENTRENADOR a UTF8
    'ENTRADA Formato ANSI
    'Salida Formato UTF8 con prohibiciones
    Public Function ANSI_To_UTF8(sAnsi As String) As String
        Dim s1 As String

        s1 = Replace(sAnsi, "&", "&amp;")
        s1 = Replace(s1, "<", "&lt;")
        s1 = Replace(s1, ">", "&gt;")
        ' The text is not re-encoded. This only escapes it for XML text. "&" goes first so the
        ' entities added next are not escaped twice: "A&B <C>" becomes "A&amp;B &lt;C&gt;".
        s1 = Replace(s1, """", "'")
        ' Double quotes became apostrophes above, so the value can sit inside the double-quoted
        ' attributes this module builds: say "hi" becomes say 'hi'.
        ANSI_To_UTF8 = s1
    End Function

    Public Function GetnbFicheroLog() As String
        Dim DirSalida As String
        Dim PathSalida As String

        GetnbFicheroLog = ""
        ' One folder per local day, named yyyyMMdd, under c:\drasara\log. The folder is created
        ' on every call, so the returned path always has an existing parent.
        DirSalida = Format(My.Computer.Clock.LocalTime.Year, "0000") & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00")
        PathSalida = "\drasara\log\" & DirSalida
        CrearDirectoriosNecesarios("c:", PathSalida)
        ' Only the folder changes with the day; the file name inside it is fixed.
        PathSalida = "c:\drasara\log\" & DirSalida & "\DraneVik.log"
        GetnbFicheroLog = PathSalida
    End Function

    'COMPROBAR SI HAY CAMBIO DE LOG Y EN ESE CASO , HACER UN PRINT DE LAS VARIABLES DEL 
    'SISTEMA y la versión de la Dll
    Public Function ComprobarSiCambioDeLog() As Boolean
        Dim FicheroLogTemporal As String

        Try
            ComprobarSiCambioDeLog = False
            FicheroLogTemporal = GetnbFicheroLog()
            ' FicheroLog is switched before the check so the header line below goes into the new
            ' day's file, which WriteLog creates on its first append. True comes back only on the
            ' first call that finds that day's file missing. Later calls on the same day find the
            ' file and return False.
            Variables_Globales.FicheroLog = FicheroLogTemporal
            If Not My.Computer.FileSystem.FileExists(RutaLocal(FicheroLogTemporal)) Then
                ComprobarSiCambioDeLog = True
                WriteLog("**********  " + My.Computer.Name + "  *************   Version = " + version)

            End If
            Variables_Globales.FicheroLog = FicheroLogTemporal

        Catch ex As Exception
            ComprobarSiCambioDeLog = False
        End Try
    End Function

    'Crear el directorio de la salida a disco de los XML previa grabación de la tabla de XML para procesarlos
    'TRABAJA CON PATH que lleve delante DISCO.
    Public Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)
        Dim s() As String
        Dim i As Short
        Dim sDir As String

        Try
            s = Split(szDir, "\")
            ' A trailing "\" is added to the base when missing, so both "c:" and "c:\" work. Empty
            ' segments from leading or doubled "\" are skipped, and "\drasara\log\x" creates
            ' c:\drasara, then c:\drasara\log, then c:\drasara\log\x.
            If Mid(sDiscoBase, Len(sDiscoBase), 1) <> "\" Then
                sDir = sDiscoBase & "\"
            Else
                sDir = sDiscoBase
            End If
            For i = 0 To s.Length - 1
                If Trim(s(i)) <> "" Then
                    sDir = sDir & s(i)

                    If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sDir)) Then
                        ' A failed create is ignored. The loop still appends the separator and
                        ' goes on to the next level.
                        Try
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sDir))
                        Catch ex As Exception

                        End Try
                        sDir = sDir & "\"
                    Else
                        sDir = sDir & "\"
                    End If
                End If
            Next
        Catch ex As Exception
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString)
        End Try
    End Sub

    'CREA EL DATASET AL PRINCIPIO DE TODO
    'ABRS DE JUGADORES ASOCIADO A LAS COMPETICIONES, HACER UN BULK RAPIDO
    Public Sub CargarAbrJugadoresDataset(ByVal idCompe As Integer, ByVal idCategoria As Integer)
        Dim Adaptador As OdbcDataAdapter
        Dim sqlTmp As String

        Try

            sqlTmp = ""
            ' Chooses the query by Datos_Compe.Division, so Sacar_Datos_Competicion must already
            ' have run for the same competition.
            Select Case Datos_Compe.Division
                Case 2
                    ' Division 2 collects player ids from all four slots, idLoc, idVis, idLoc2 and
                    ' idVis2, while Division 1 uses only idLoc and idVis. Each visitor part leaves
                    ' out ids already seen in the matching local slot in that competition, and
                    ' UNION removes any remaining duplicate pairs.
                    sqlTmp = "SELECT DISTINCT (CAL.idLoc) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlTmp = sqlTmp & " FROM Calendario CAL, Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idLoc > 0"
                    sqlTmp = sqlTmp & " AND JUG.idJugador = CAL.idLoc"

                    sqlTmp = sqlTmp & " UNION "
                    sqlTmp = sqlTmp & " SELECT DISTINCT (CAL.idVis) AS idEquipo, IFNULL(JUG.abrJugador,'') AS abrNombre FROM Calendario CAL, Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idVis > 0"
                    sqlTmp = sqlTmp & " AND idVis NOT IN (SELECT DISTINCT (idLoc) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlTmp = sqlTmp & " AND JUG.idJugador = CAL.idVis"

                    sqlTmp = sqlTmp & " UNION "
                    sqlTmp = sqlTmp & " SELECT DISTINCT (CAL.idLoc2) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlTmp = sqlTmp & " FROM Calendario CAL, Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idLoc2 > 0"
                    sqlTmp = sqlTmp & " AND JUG.idJugador = CAL.idLoc2"

                    sqlTmp = sqlTmp & " UNION "
                    sqlTmp = sqlTmp & " SELECT DISTINCT (CAL.idVis2) AS idEquipo,  IFNULL(JUG.abrJugador,'') AS abrNombre FROM Calendario CAL, Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idVis2 > 0"
                    sqlTmp = sqlTmp & " AND idVis2 NOT IN (SELECT DISTINCT (idLoc2) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlTmp = sqlTmp & " AND JUG.idJugador = CAL.idVis2"

                Case 1
                    sqlTmp = "SELECT DISTINCT (CAL.idLoc) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlTmp = sqlTmp & " FROM Calendario CAL,  Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idLoc > 0"
                    sqlTmp = sqlTmp & " AND JUG.idJugador = CAL.idLoc"

                    sqlTmp = sqlTmp & " UNION "
                    sqlTmp = sqlTmp & " SELECT DISTINCT (CAL.idVis) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre  FROM Calendario CAL, Jugadores JUG"
                    sqlTmp = sqlTmp & " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlTmp = sqlTmp & " AND CAL.idVis > 0"
                    sqlTmp = sqlTmp & " AND idVis NOT IN (SELECT DISTINCT (idLoc) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlTmp = sqlTmp & " AND  CAL.idVis = JUG.idJugador"

            End Select

            ' A new DataSet replaces the old one before filling. For any other Division the SQL
            ' stays empty, so Fill fails and the error is logged. The DataSet is then left with no
            ' tables, which Get_Abr_Jugador turns into empty abbreviations.
            dsJugadoresAbr = New DataSet
            Try
                Adaptador = New OdbcDataAdapter(sqlTmp, odbcMysql)
                Adaptador.Fill(dsJugadoresAbr)
                Adaptador.Dispose()
            Catch ex As Exception
                WriteLog("CargarAbrJugadoresDataset, sqlTmp = " & sqlTmp & ". err= " & ex.ToString)
                Exit Sub
            End Try
            Adaptador = Nothing

        Catch ex2 As Exception
            WriteLog("CargarAbrJugadoresDataset,  err= " & ex2.ToString)
        End Try

    End Sub

    Public Sub CargarPaisesDataset()
        Dim Adaptador As OdbcDataAdapter
        Dim sqlTmp As String

        Try
            ' Rows with an empty Pais are left out, and PaisINT is renamed PaCoi, the column
            ' Get_Pais_COI reads.
            sqlTmp = "SELECT Pais, PaisINT as PaCoi FROM Paises WHERE Pais <> ''"
            dsPaises = New DataSet
            Try
                Adaptador = New OdbcDataAdapter(sqlTmp, odbcMysql)
                Adaptador.Fill(dsPaises)
                Adaptador.Dispose()
            Catch ex As Exception
                WriteLog("CargarPaisesDataset, sqlTmp = " & sqlTmp & ". err= " & ex.ToString)
                Exit Sub
            End Try
            Adaptador = Nothing
        Catch ex2 As Exception
            WriteLog("CargarPaisesDataset,  err= " & ex2.ToString)
        End Try
    End Sub

    'DADO UN IDENTIFICADOR DE Mandar FICHERO ASOCIADO AL MISMO LO SACA DE MEMORIA
    Public Function GetArchivoAEnviar(idFicheroEnviado As String, pathArchivo As String) As Boolean
        Dim sTmp As String
        Dim Adaptador As OdbcDataAdapter
        Dim Data_TMP As DataTable
        Dim nbTmp As String
        Dim Lectura_Archivo As StreamWriter

        GetArchivoAEnviar = False
        ' The id is passed through an ODBC "?" placeholder, which binds by position, so the
        ' parameter's name has no effect on the match.
        sTmp = "SELECT LENGTH(FicheroEnviado) As TamanoArchivo, FicheroEnviado FROM Envios_Ficheros WHERE idFicheroEnviado = ?"
        Data_TMP = New DataTable
        Try
            Adaptador = New OdbcDataAdapter(sTmp, odbcMysql)
            Adaptador.SelectCommand.Parameters.AddWithValue("@idFicheroEnviado", idFicheroEnviado)
            Adaptador.Fill(Data_TMP)
            Adaptador.Dispose()
        Catch ex As Exception
            WriteLog(", sqltmp = " & sTmp & ". Err: " & ex.ToString)
            Exit Function
        End Try
        Adaptador = Nothing

        ' If no stored file matches the id, the function returns False and writes nothing.
        If Data_TMP.Rows.Count = 0 Then Exit Function
        ' Column 1 is FicheroEnviado, the stored content itself.
        nbTmp = Data_TMP.Rows(0).Item(1)
        Data_TMP = Nothing

        ' The content is written trimmed and as UTF-8, replacing any file already at pathArchivo.
        ' Errors while writing are not caught here and reach the caller.
        Lectura_Archivo = New StreamWriter(RutaLocal(pathArchivo), False, System.Text.Encoding.UTF8)
        Lectura_Archivo.Write(Trim(nbTmp))

        Lectura_Archivo.Close()
        GetArchivoAEnviar = True
    End Function

    'LA FUNCION replace existe la uso x defecto de string con lo que en este podría dar problemas si cambiara 
    'MS
    Public Function FormatMysqlText(sTexto As String) As String
        ' Doubles each single quote so the text can go inside a '...' literal in SQL: O'X becomes
        ' O''X.
        FormatMysqlText = Replace(sTexto, "'", "''")
    End Function

    Public Sub PrbDocker()
        Dim DatosSalidaUniverso As String = "c:\drasara\log\20221011\prb_utf8.Xml"
        Dim DatosSalidaUniversoDefault As String = "c:\drasara\log\20221011\prb_default.Xml"


        Dim DatosSalidaUniverso2 As String = "c:\drasara\log\20221011\prb_utf8_write.Xml"

        ' Writes the same small XML sample three times so the outputs can be compared: line by
        ' line as UTF-8, in one Write call as UTF-8, and line by line in the system default
        ' encoding. The paths are fixed, and their folder must already exist because no directory
        ' is created here.
        Dim objWriter As New System.IO.StreamWriter(RutaLocal(DatosSalidaUniverso), False, System.Text.Encoding.UTF8)
        Dim objWriterDefault As System.IO.StreamWriter
        Dim objWriter2 As System.IO.StreamWriter

        Dim sqlSent As String

        'ESCRIBIR EN UTF8
        sqlSent = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
        objWriter.WriteLine(sqlSent)
        sqlSent = "<Calendario>"
        objWriter.WriteLine(sqlSent)
        'Escribiendo utf8
        sqlSent = "<NombreEquipo>Panathinaikos, Gijón, Coruña, Güadalajara</NombreEquipo>"

        objWriter.WriteLine(sqlSent)
        sqlSent = "</Calendario>"
        objWriter.WriteLine(sqlSent)
        objWriter.Close()
        objWriter = Nothing

        objWriter2 = New System.IO.StreamWriter(RutaLocal(DatosSalidaUniverso2), False, System.Text.Encoding.UTF8)
        sqlSent = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
        sqlSent = sqlSent & "<Calendario>"
        'Escribiendo utf8
        sqlSent = sqlSent & "<NombreEquipo>Panathinaikos, Gijón, Coruña, Güadalajara</NombreEquipo>"
        sqlSent = sqlSent & "</Calendario>"
        objWriter2.Write(sqlSent)
        objWriter2.Close()
        objWriter2 = Nothing

        'ESCRIBIR EN DEFAULT
        objWriterDefault = New System.IO.StreamWriter(RutaLocal(DatosSalidaUniversoDefault), False, System.Text.Encoding.Default)
        sqlSent = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
        objWriterDefault.WriteLine(sqlSent)
        sqlSent = "<Calendario>"
        objWriterDefault.WriteLine(sqlSent)
        'Escribiendo ANSI considerTambién hay que convertirlo
        sqlSent = "<NombreEquipo>Panathinaikos, Gijón, Coruña, Güadalajara</NombreEquipo>"
        objWriterDefault.WriteLine(sqlSent)

        sqlSent = "</Calendario>"
        objWriterDefault.WriteLine(sqlSent)
        objWriterDefault.Close()
        objWriterDefault = Nothing

    End Sub

End Module
