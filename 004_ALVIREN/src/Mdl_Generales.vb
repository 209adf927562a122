' Shared helpers for a program that reads competition, match, team and country data from a
' database through the ODBC connection odbcMysql, and writes dated log files and XML attribute
' fragments from that data. Most lookups build their query into the module-level sql string, fill
' a DataTable, and copy the first row into global records such as Datos_Compe, Datos_PAR and
' Datos_JOR, which later helpers read. Call order matters: Sacar_Datos_Competicion fills
' Datos_Compe before the attribute builders run, Cargar_Array_Datos_Equipo and the two dataset
' loaders fill caches before the lookups that search them, and ComprobarSiCambioDeLog sets
' FicheroLog before WriteLog appends to it. Query failures are logged and turned into default
' return values, not raised to the caller.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Math

Module Mdl_Generales

    ''' <summary>
    ''' Creates each level of sDirectorio under the drive sUnidad, one level at a time, so deep
    ''' paths work even when parents are missing. It returns an empty string when every level exists
    ''' or was created, and it also returns empty without doing anything when either argument is
    ''' blank.
    ''' </summary>
    Public Function Crear_Directorios(ByVal sUnidad As String, ByVal sDirectorio As String) As String
        Dim sSecDir As String
        Dim arDirs As String()
        Dim i As Integer
        Dim bOk As Boolean

        Crear_Directorios = ""

        If Trim(sUnidad) = "" Then Exit Function
        If Trim(sDirectorio) = "" Then Exit Function

        ' Splitting on backslashes gives one segment per level. For example, "c:" with "\a\b"
        ' builds "c:\a" and then "c:\a\b".
        arDirs = Split(sDirectorio, "\")

        sSecDir = sUnidad
        For i = 0 To arDirs.Length - 1
            ' Leading, trailing or doubled backslashes produce empty segments, and these are
            ' skipped so no empty level is appended to the path.
            If Trim(arDirs(i)) <> "" Then
                sSecDir = sSecDir & "\" & arDirs(i)
                bOk = My.Computer.FileSystem.DirectoryExists(RutaLocal(sSecDir))
                If Not bOk Then
                    Try
                        Directory.CreateDirectory(RutaLocal(sSecDir))
                    Catch ex As Exception
                        ' The loop keeps going after a failure, so the text returned describes the
                        ' last level that could not be created.
                        Crear_Directorios = "ERROR AL CREAR DIRECTORIO!!!! " & ex.Message.ToString
                    End Try
                End If
            End If
        Next i

    End Function

    ''' <summary>
    ''' Loads the Competiciones row for iCom into the global Datos_Compe and returns True only when
    ''' that row was found. For sport 10 with Division below 4 it also collects the related
    ''' competitions of the same season. Get_Atributos_PETA_PGRAL and CargarAbrJugadoresDataset
    ''' later read Datos_Compe.
    ''' </summary>
    Public Function Sacar_Datos_Competicion(ByVal iCom As Integer) As Boolean
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim i As Integer

        Sacar_Datos_Competicion = False
        sql = "SELECT * FROM Competiciones"
        sql = sql & " WHERE idCompe = " & Trim(iCom)

        tbMySql = New DataTable
        Try
            ' Fill opens odbcMysql if it is closed and returns it to its previous state
            ' afterwards, so callers do not need to open it around these lookups.
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog("Sacar_Datos_Competicion, sql = " & sql & ". Err : " & ex.ToString)
            ' A failed query returns False and leaves Datos_Compe as it was. The error and the
            ' exact SQL text go to the log.
            Exit Function
        End Try
        daMySql = Nothing

        ' Only the first row is read. Each column is assigned straight to its field, so any NULL
        ' in these columns raises an exception in this block instead of being defaulted.
        If tbMySql.Rows.Count > 0 Then
            With Datos_Compe
                .idDeporte = tbMySql.Rows(0).Item("idDeporte")
                .idCompe = tbMySql.Rows(0).Item("idCompe")
                .nbCompe = tbMySql.Rows(0).Item("nbCompe")
                .nbCompeOficial = tbMySql.Rows(0).Item("nbCompeOficial")
                .Temporada = tbMySql.Rows(0).Item("Temporada")
                .idTipoCompe = tbMySql.Rows(0).Item("idTipoCompe")
                .idTipoEquipo = tbMySql.Rows(0).Item("idTipoEquipo")
                .Division = tbMySql.Rows(0).Item("Division")
                .NJornadas = tbMySql.Rows(0).Item("NJornadas")
                .idTipoClasificacion = tbMySql.Rows(0).Item("idTipoClasificacion")
                .idCompeUnico = tbMySql.Rows(0).Item("idCompeUnico")
                .idCompeElvitra = tbMySql.Rows(0).Item("idCompeElvitra")
                .idSeasonElvitra = tbMySql.Rows(0).Item("idSeasonElvitra")
                .idDirectosElvitra = tbMySql.Rows(0).Item("idDirectosElvitra")
                .idTipoEstadio = tbMySql.Rows(0).Item("idTipoEstadio")
                .PuntosGanar = tbMySql.Rows(0).Item("PuntosGanar")
                .PuntosEmpatar = tbMySql.Rows(0).Item("PuntosEmpatar")
                .PuntosPerder = tbMySql.Rows(0).Item("PuntosPerder")
                .idEstado = tbMySql.Rows(0).Item("idEstado")
                .idCompeSDAPI = Trim(tbMySql.Rows(0).Item("idCompeSDAPI"))

                Sacar_Datos_Competicion = True

            End With
        End If

        tbMySql = Nothing

        Try
            ' Builds two lists over every sport-10 competition of the same season with Division
            ' below 4. For example, rows (idCompeUnico 55, Division 1) and (66, 2) give
            ' idCompeUnicoRelacionadas "55,66" and ModalidesRelacionadas "Cat1"="55"##"Cat2"="66",
            ' which is the ##-separated name=value form that GetCampoResultado reads.
            If Datos_Compe.idDeporte = 10 And Datos_Compe.Division < 4 Then
                sql = "SELECT idCompeUnico, Division FROM Competiciones"
                sql = sql & " WHERE idDeporte = " & Trim(10)
                sql = sql & " AND Division < 4 "
                sql = sql & " AND Temporada = " & Trim(Datos_Compe.Temporada)
                tbMySql = New DataTable
                Try
                    daMySql = New OdbcDataAdapter(sql, odbcMysql)
                    daMySql.Fill(tbMySql)
                    daMySql.Dispose()
                Catch ex As Exception
                    WriteLog("Sacar_Datos_Competicion, sql = " & sql & ". Err : " & ex.ToString)
                    Exit Function
                End Try
                daMySql = Nothing
                For i = 0 To tbMySql.Rows.Count - 1
                    ' A new list starts only when the field is empty. Otherwise each row is
                    ' appended to whatever the field already holds.
                    If Datos_Compe.idCompeUnicoRelacionadas = "" Then
                        Datos_Compe.idCompeUnicoRelacionadas = Trim(tbMySql.Rows(i).Item("idCompeUnico"))
                        Datos_Compe.ModalidesRelacionadas = """Cat" & Trim(tbMySql.Rows(i).Item("Division")) & """=""" & Trim(tbMySql.Rows(i).Item("idCompeUnico")) & """"
                    Else
                        Datos_Compe.idCompeUnicoRelacionadas = Datos_Compe.idCompeUnicoRelacionadas & "," & Trim(tbMySql.Rows(i).Item("idCompeUnico"))
                        Datos_Compe.ModalidesRelacionadas = Datos_Compe.ModalidesRelacionadas & "##""Cat" & Trim(tbMySql.Rows(i).Item("Division")) & """=""" & Trim(tbMySql.Rows(i).Item("idCompeUnico")) & """"
                    End If
                Next
                tbMySql = Nothing
            End If
        Catch ex As Exception
            ' An exception while building the related lists makes the function return False, even
            ' though Datos_Compe was already filled from the main row.
            Sacar_Datos_Competicion = False
        End Try

        ' For sport 11, division 1 is stored as 100. Get_Atributos_PETA_PGRAL tests for that
        ' value, so the remap has to stay after the related-competitions block and before those
        ' builders run.
        If Datos_Compe.idDeporte = 11 And Datos_Compe.Division = 1 Then Datos_Compe.Division = 100

    End Function

    ''' <summary>
    ''' Finds the competition with idCompeUnico iComUnico and idEstado 0, and returns its idCompe
    ''' and name through iCom and sCom.
    ''' </summary>
    Public Sub Sacar_Nombre_Competicion(ByVal iComUnico As Integer, ByRef iCom As Integer, ByRef sCom As String)
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable

        sql = "SELECT idCompe, nbCompe FROM Competiciones"
        sql = sql & " WHERE idCompeUnico = " & Trim(iComUnico)
        sql = sql & "   AND idEstado = 0"
        ' Descending order puts the highest idCompe first, and only that row is used.
        sql = sql & " ORDER BY idCompe DESC"

        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        daMySql = Nothing

        ' When nothing matches or the query fails, iCom and sCom keep the values the caller passed
        ' in.
        If tbMySql.Rows.Count > 0 Then
            iCom = tbMySql.Rows(0).Item("idCompe")
            sCom = tbMySql.Rows(0).Item("nbCompe")
        End If

        tbMySql = Nothing

    End Sub

    ''' <summary>
    ''' Loads one fixture of competition iCom, identified by idCal, into the global Datos_PAR,
    ''' including stadium and TV data. It returns True only when the fixture exists.
    ''' </summary>
    Public Function Sacar_Datos_Partido(ByVal iCom As Integer, ByVal idCal As Integer) As Boolean
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable

        Sacar_Datos_Partido = False
        sql = "SELECT codFase"
        sql = sql & ", Jornada"
        sql = sql & ", Grupo"
        sql = sql & ", idCal"
        sql = sql & ", idLoc"
        sql = sql & ", idVis"
        sql = sql & ", nbLoc"
        sql = sql & ", nbVis"
        sql = sql & ", PaisLoc"
        sql = sql & ", PaisVis"
        sql = sql & ", Fecha"
        sql = sql & ", Hora"
        ' The IFNULL defaults cover fixtures without a stadium or TV row, so the direct
        ' assignments below do not meet NULL in these columns.
        sql = sql & ", IFNULL(EST.idEstadio,0) as idEstadio"
        sql = sql & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
        sql = sql & ", IFNULL(Capacidad,'') AS Capacidad"
        sql = sql & ", GSDirecto"
        ' A fixture with no TV list yields ",,", which keeps the stored value in its
        ' comma-separated shape.
        sql = sql & ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"
        sql = sql & ", PuestoFinal"
        sql = sql & ", idLoc2"
        sql = sql & ", idVis2"
        sql = sql & ", nbLoc2"
        sql = sql & ", nbVis2"
        sql = sql & ", PaisLoc2"
        sql = sql & ", PaisVis2"
        sql = sql & ", idEquipoLoc"
        sql = sql & ", idEquipoVis"
        sql = sql & ", idCalElvitra"
        sql = sql & ", idEstado"
        sql = sql & ", ResLoc"
        sql = sql & ", ResVis"
        sql = sql & " FROM Calendario CAL"
        sql = sql & " LEFT OUTER JOIN Estadios EST ON EST.idEstadio = CAL.idEstadio"
        sql = sql & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
        ' These TV filters sit in the join condition, not in WHERE, so fixtures without a matching
        ' TV row are still returned.
        sql = sql & "                                 AND TV.idClase = " & Trim(1)
        sql = sql & "                                 AND TV.idCategoria = " & Trim(1)
        sql = sql & " WHERE idCompe = " & Trim(iCom)
        sql = sql & "   AND idCal = " & Trim(idCal)
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        daMySql = Nothing

        ' Columns without IFNULL, such as ResLoc, ResVis and the second pair of names, are
        ' assigned directly, so a NULL in any of them raises an exception here.
        If tbMySql.Rows.Count > 0 Then
            With Datos_PAR
                .idEstado = tbMySql.Rows(0).Item("idEstado")
                .iResLoc = tbMySql.Rows(0).Item("ResLoc")
                .iResVis = tbMySql.Rows(0).Item("ResVis")
                .idCal = tbMySql.Rows(0).Item("idCal")
                .idFas = tbMySql.Rows(0).Item("codFase")
                .idJor = tbMySql.Rows(0).Item("Jornada")
                .Grupo = tbMySql.Rows(0).Item("Grupo")
                .idLoc = tbMySql.Rows(0).Item("idLoc")
                .idVis = tbMySql.Rows(0).Item("idVis")
                .nbLoc = tbMySql.Rows(0).Item("nbLoc")
                .nbVis = tbMySql.Rows(0).Item("nbVis")
                .sPaisL = tbMySql.Rows(0).Item("PaisLoc")
                .sPaisV = tbMySql.Rows(0).Item("PaisVis")
                .sFec = tbMySql.Rows(0).Item("Fecha")
                .sHor = tbMySql.Rows(0).Item("Hora")
                .idEstadio = tbMySql.Rows(0).Item("idEstadio")
                .nbEstadio = tbMySql.Rows(0).Item("nbEstadio")
                .sCapaEstadio = tbMySql.Rows(0).Item("Capacidad")
                .iGSDirecto = tbMySql.Rows(0).Item("GSDirecto")
                .sListaTV = tbMySql.Rows(0).Item("idsTelevisiones")
                .iPuestoFinal = tbMySql.Rows(0).Item("PuestoFinal")
                .idLoc2 = tbMySql.Rows(0).Item("idLoc2")
                .idVis2 = tbMySql.Rows(0).Item("idVis2")
                .nbLoc2 = tbMySql.Rows(0).Item("nbLoc2")
                .nbVis2 = tbMySql.Rows(0).Item("nbVis2")
                .sPaisL2 = tbMySql.Rows(0).Item("PaisLoc2")
                .sPaisV2 = tbMySql.Rows(0).Item("PaisVis2")
                .idEquipoLoc = tbMySql.Rows(0).Item("idEquipoLoc")
                .idEquipoVis = tbMySql.Rows(0).Item("idEquipoVis")
                .idCalElvitra = tbMySql.Rows(0).Item("idCalElvitra")

                Sacar_Datos_Partido = True

            End With

        End If
        tbMySql = Nothing

    End Function

    ''' <summary>
    ''' Reads the file sFic as UTF-8 and checks that each opening tag in the comma-separated list
    ''' sNodosIni occurs as often as its closing tag. It returns an empty string when all counts
    ''' agree, and otherwise a message for the first tag whose counts differ.
    ''' </summary>
    Public Function Comprobar_Nodos_Xml(ByVal sFic As String, ByVal sNodosIni As String) As String
        ' The closing-tag list comes from putting "/" after every "<", so "<a,<b" becomes
        ' "</a,</b" and the two lists keep the same order.
        Dim sNodosMd As String = Replace(sNodosIni, "<", "</")
        Dim i As Int16, ii As Integer, j As Integer, jj As Integer, bBien As String, sCad As String
        Dim nbNodosIni() As String, nbNodosMd() As String
        Dim iNroNodIni() As Integer, iNroNodMd() As Integer
        Dim sr As StreamReader
        Dim sCadXml As String

        Comprobar_Nodos_Xml = ""

        nbNodosIni = Split(sNodosIni, ",")
        nbNodosMd = Split(sNodosMd, ",")
        ' ReDim with Length makes each count array one slot longer than its tag list. The extra
        ' slot is never read.
        ReDim iNroNodIni(nbNodosIni.Length)
        ReDim iNroNodMd(nbNodosMd.Length)

        ' The final True lets the reader detect a byte-order mark and switch encoding from it.
        sr = New StreamReader(RutaLocal(sFic), System.Text.Encoding.UTF8, True)
        sCadXml = sr.ReadToEnd
        sr.Close()

        For i = 0 To nbNodosIni.Length - 1
            iNroNodIni(i) = 0
        Next i
        For i = 0 To nbNodosIni.Length - 1
            bBien = False
            sCad = sCadXml
            ' Counts occurrences by repeatedly finding the tag and cutting the text after it. In
            ' "<a><a></a>", "<a" is found twice before InStr returns 0, so the count is 2.
            Do While Not bBien
                ii = InStr(sCad, nbNodosIni(i))
                If ii = 0 Then
                    bBien = True
                Else
                    ' The cut starts one character past the end of the match, so the search
                    ' resumes after the tag plus the next character.
                    sCad = Mid(sCad, ii + Len(nbNodosIni(i)) + 1)
                    iNroNodIni(i) = iNroNodIni(i) + 1
                End If
            Loop
        Next i

        For i = 0 To nbNodosMd.Length - 1
            iNroNodMd(i) = 0
        Next i
        For i = 0 To nbNodosMd.Length - 1
            bBien = False
            sCad = sCadXml
            Do While Not bBien
                ii = InStr(sCad, nbNodosMd(i))
                If ii = 0 Then
                    bBien = True
                Else
                    sCad = Mid(sCad, ii + Len(nbNodosMd(i)) + 1)
                    iNroNodMd(i) = iNroNodMd(i) + 1
                End If
            Loop
        Next i

        ' Counts are compared pairwise in list order, and the loop stops at the first mismatch, so
        ' only one difference is reported.
        For i = 0 To nbNodosIni.Length - 1
            If iNroNodIni(i) <> iNroNodMd(i) Then
                Comprobar_Nodos_Xml = "Nodo " & nbNodosIni(i) & " aparece " & Trim(iNroNodIni(i)) & " veces DISTINTO de " & nbNodosMd(i) & " aparece " & Trim(iNroNodMd(i))
                Exit For
            End If
        Next i

    End Function

    ''' <summary>
    ''' Appends one line to the file named in FicheroLog, prefixed with the current time of day. Any
    ''' failure to open or write is swallowed, so logging never interrupts the caller.
    ''' </summary>
    Public Sub WriteLog(ByVal Texto As String)
        Dim time As String

        time = TimeOfDay

        Try
            ' File number 10 is fixed, so the file is closed again before returning to keep that
            ' number free for the next call.
            FileOpen(10, RutaLocal(FicheroLog), OpenMode.Append)
            PrintLine(10, Trim(time) & ": " & Texto)
            FileClose(10)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the machine name, or an empty string if it cannot be read.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String
        Try
            Leer_Nombre_Maquina = My.Computer.Name
        Catch ex As Exception
            Leer_Nombre_Maquina = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns a tEqu record for team idEquipo, with its country code and coach. Text fields start
    ''' empty and idEntrenador starts at 0, and these defaults are what callers get when the query
    ''' fails or the team is not found.
    ''' </summary>
    Public Function Get_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Get_Datos_Equipos.nbEquipo = ""
        Get_Datos_Equipos.abrEquipo = ""
        Get_Datos_Equipos.Pais = ""
        Get_Datos_Equipos.PaisCOI = ""
        Get_Datos_Equipos.idEntrenador = 0
        Get_Datos_Equipos.nbEntrenador = ""

        sql = "SELECT nbEquipo"
        sql = sql & ", abrEquipo"
        sql = sql & ", EQU.Pais as Pais"
        sql = sql & ", IFNULL(PaisINT,'') as PaisCOI"
        sql = sql & ", EQU.idEntrenador as idEntrenador"
        sql = sql & ", IFNULL(nbEntrenador,'') as nbEntrenador"
        sql = sql & " FROM Equipos EQU"
        sql = sql & " LEFT OUTER JOIN Paises PAI ON PAI.Pais = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Entrenadores ENT ON ENT.idEntrenador = EQU.idEntrenador"
        sql = sql & " WHERE idEquipo = " & Trim(idEquipo)

        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        daMySql = Nothing

        ' Only the first row is used. Each value is trimmed, and idEntrenador is converted back to
        ' a number when it is assigned.
        If tbMySql.Rows.Count > 0 Then
            Get_Datos_Equipos.nbEquipo = Trim(tbMySql.Rows(0).Item("nbEquipo"))
            Get_Datos_Equipos.abrEquipo = Trim(tbMySql.Rows(0).Item("abrEquipo"))
            Get_Datos_Equipos.Pais = Trim(tbMySql.Rows(0).Item("Pais"))
            Get_Datos_Equipos.PaisCOI = Trim(tbMySql.Rows(0).Item("PaisCOI"))
            Get_Datos_Equipos.idEntrenador = Trim(tbMySql.Rows(0).Item("idEntrenador"))
            Get_Datos_Equipos.nbEntrenador = Trim(tbMySql.Rows(0).Item("nbEntrenador"))
        End If

        tbMySql = Nothing

    End Function

    ''' <summary>
    ''' Rebuilds the cache Array_Equipos with every team entered in competition iCom.
    ''' Get_Array_Datos_Equipos searches that cache, so this must run first.
    ''' </summary>
    Public Sub Cargar_Array_Datos_Equipo(ByVal iCom As Integer)
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim i As Integer
        Dim oClase As New claseEqu

        Try
            sql = "SELECT TEM.idEquipo"
            sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
            sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
            sql = sql & ", IFNULL(EQU.Pais,'') as Pais"
            sql = sql & ", IFNULL(PaisINT,'') as PaisCOI"
            sql = sql & " FROM EquiposTemporadas TEM"
            sql = sql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = TEM.idEquipo"
            sql = sql & " LEFT OUTER JOIN Paises  PAI ON PAI.Pais     = EQU.Pais"
            sql = sql & " WHERE idCompe = " & Trim(iCom)

            tbMySql = New DataTable
            Try
                daMySql = New OdbcDataAdapter(sql, odbcMysql)
                daMySql.Fill(tbMySql)
                daMySql.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Sub
            End Try
            daMySql = Nothing

            ' The list is replaced only after the query succeeds, so a failed query leaves the
            ' previous cache in place. Any other error is swallowed silently.
            Array_Equipos = New Generic.List(Of claseEqu)
            For i = 0 To tbMySql.Rows.Count - 1
                oClase = New claseEqu
                oClase.idEquipo = Trim(tbMySql.Rows(i).Item("idEquipo"))
                oClase.nbEquipo = Trim(tbMySql.Rows(i).Item("nbEquipo"))
                oClase.abrEquipo = Trim(tbMySql.Rows(i).Item("abrEquipo"))
                oClase.Pais = Trim(tbMySql.Rows(i).Item("Pais"))
                oClase.PaisCOI = Trim(tbMySql.Rows(i).Item("PaisCOI"))
                Array_Equipos.Add(oClase)
            Next i

            tbMySql = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Looks team idEquipo up in Array_Equipos and returns the first match. The coach fields always
    ''' keep their defaults here, because the cache has no coach data.
    ''' </summary>
    Public Function Get_Array_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim i As Int16

        Get_Array_Datos_Equipos.nbEquipo = ""
        Get_Array_Datos_Equipos.abrEquipo = ""
        Get_Array_Datos_Equipos.Pais = ""
        Get_Array_Datos_Equipos.PaisCOI = ""
        Get_Array_Datos_Equipos.idEntrenador = 0
        Get_Array_Datos_Equipos.nbEntrenador = ""

        ' This is a linear scan, and Array_Equipos must already be built by
        ' Cargar_Array_Datos_Equipo. If no entry matches, the empty defaults are returned.
        For i = 0 To Array_Equipos.Count - 1
            If Array_Equipos(i).idEquipo = idEquipo Then
                Get_Array_Datos_Equipos.nbEquipo = Trim(Array_Equipos(i).nbEquipo)
                Get_Array_Datos_Equipos.abrEquipo = Trim(Array_Equipos(i).abrEquipo)
                Get_Array_Datos_Equipos.Pais = Trim(Array_Equipos(i).Pais)
                Get_Array_Datos_Equipos.PaisCOI = Trim(Array_Equipos(i).PaisCOI)
                Exit For
            End If
        Next i

    End Function

    ''' <summary>
    ''' Maps a country name to its international code using the cached dsPaises table from
    ''' CargarPaisesDataset. It returns an empty string when there is no match or on any error.
    ''' </summary>
    Public Function Get_Pais_COI(sPais As String) As String
        Dim sAux As String = "", sCmp As String
        Dim wRows() As DataRow
        Try
            ' Single quotes are doubled because DataTable.Select uses quoted string literals. For
            ' example, a name like O'X becomes the filter Pais = 'O''X'.
            sCmp = "Pais = '" & Replace(Trim(sPais), "'", "''") & "'"
            wRows = dsPaises.Tables(0).Select(sCmp)
            If wRows.Count > 0 Then
                sAux = Trim(wRows(0)("PaCoi"))
            End If
        Catch ex As Exception
            WriteLog("Get_Pais_COI, err: " & ex.ToString)
        End Try

        Get_Pais_COI = sAux

    End Function

    ''' <summary>
    ''' Builds a match code from the competition number and the fields of a fixture row. The prefix
    ''' and the fields used depend on the sport number iDep. The result is an empty string when a
    ''' team-based sport has no positive idLoc and idVis.
    ''' </summary>
    Public Function GetCodigoPartido(ByVal iCom As Long, ByVal iDep As Integer, ByVal wRow As DataRow) As String
        Dim sAux As String = ""
        ' For iDep 1, iCom 123, CodFase 2, Jornada 5, idLoc 45 and idVis 678 the code is
        ' POP_00123_02_05_00045_00678. The zero padding applies when the row values are numeric.
        Select Case iDep
            Case 1, 101
                If wRow("idLoc") > 0 And wRow("idVis") > 0 Then
                    sAux = "POP_"
                    sAux &= String.Format("{0:00000}", iCom)
                    sAux &= "_" & String.Format("{0:00}", wRow("CodFase"))
                    sAux &= "_" & String.Format("{0:00}", wRow("Jornada"))
                    sAux &= "_" & String.Format("{0:00000}", wRow("idLoc"))
                    sAux &= "_" & String.Format("{0:00000}", wRow("idVis"))
                End If
            ' These sports are keyed by competition and matchday only. For example, iCom 123 with
            ' Jornada 5 gives POB_00123_05.
            Case 10, 11, 9, 109
                sAux = "POB_"
                sAux &= String.Format("{0:00000}", iCom)
                sAux &= "_" & String.Format("{0:00}", wRow("Jornada"))
            ' These sports use the fixture id instead of the team ids, so the code does not depend
            ' on idLoc or idVis being set.
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                sAux = "POB_"
                sAux &= String.Format("{0:00000}", iCom)
                sAux &= "_" & String.Format("{0:00}", wRow("CodFase"))
                sAux &= "_" & String.Format("{0:00}", wRow("Jornada"))
                sAux &= "_" & String.Format("{0:00000}", wRow("idCal"))
            Case Else
                ' Every other sport uses the same layout as sport 1 but with the POB_ prefix.
                If wRow("idLoc") > 0 And wRow("idVis") > 0 Then
                    sAux = "POB_"
                    sAux &= String.Format("{0:00000}", iCom)
                    sAux &= "_" & String.Format("{0:00}", wRow("CodFase"))
                    sAux &= "_" & String.Format("{0:00}", wRow("Jornada"))
                    sAux &= "_" & String.Format("{0:00000}", wRow("idLoc"))
                    sAux &= "_" & String.Format("{0:00000}", wRow("idVis"))
                End If
        End Select

        Return sAux

    End Function

    ''' <summary>
    ''' Rearranges a date string between day-month-year and year-month-day layouts. Origin and
    ''' destination formats are named with the letters A, M and D, either run together (positional)
    ''' or separated by -, / or . between the parts.
    ''' </summary>
    Public Function Formatear_Fechas(ByVal sFechaOrigen As String, ByVal sFormatOrigen As String, ByVal sFormatDestino As String) As String
        Dim sDia As String = "", sMes As String = "", sAño As String = "", s As String()
        Dim sFechaResult As String = ""
        Dim sFechaDDMMAAAA As String
        Dim sFormOrg As String, sFormDest As String

        If sFechaOrigen = "" Then
            Return ""
        End If

        ' Separators in both the date and the origin format are turned into "-". This makes
        ' "D/M/A", "D.M.A" and "D-M-A" origins all take the same split branch.
        sFechaDDMMAAAA = sFechaOrigen
        sFechaDDMMAAAA = Replace(sFechaDDMMAAAA, "/", "-")
        sFechaDDMMAAAA = Replace(sFechaDDMMAAAA, ".", "-")
        sFormOrg = sFormatOrigen
        sFormOrg = Replace(sFormOrg, "/", "-")
        sFormOrg = Replace(sFormOrg, ".", "-")
        ' Positional formats read fixed character positions, so they need zero-padded input. For
        ' example, "AMD" takes the year from characters 1 to 4, the month from 5 to 6 and the day
        ' from 7 to 8.
        Select Case sFormOrg
            Case "AMD"
                sDia = Mid(sFechaDDMMAAAA, 7, 2)
                sMes = Mid(sFechaDDMMAAAA, 5, 2)
                sAño = Mid(sFechaDDMMAAAA, 1, 4)
            Case "DMA"
                sDia = Mid(sFechaDDMMAAAA, 1, 2)
                sMes = Mid(sFechaDDMMAAAA, 3, 2)
                sAño = Mid(sFechaDDMMAAAA, 5, 4)
            Case "A-M-D"
                s = Split(sFechaDDMMAAAA, "-")
                sDia = String.Format("{0:00}", s(2))
                sMes = String.Format("{0:00}", s(1))
                sAño = String.Format("{0:0000}", s(0))
            Case "D-M-A"
                s = Split(sFechaDDMMAAAA, "-")
                sDia = String.Format("{0:00}", s(0))
                sMes = String.Format("{0:00}", s(1))
                sAño = String.Format("{0:0000}", s(2))
        End Select
        sFormDest = sFormatDestino
        ' The result is first assembled with "-" separators. For example, parts yyyy, mm and dd
        ' become yyyy-mm-dd for a year-first destination.
        Select Case sFormDest
            Case "AMD", "A-M-D", "A/M/D", "A.M.D"
                sFechaResult = sAño & "-" & sMes & "-" & sDia
            Case "DMA", "D-M-A", "D/M/A", "D.M.A"
                sFechaResult = sDia & "-" & sMes & "-" & sAño
        End Select

        sFormDest = sFormatDestino
        ' The "-" is then swapped for the destination's own separator, or removed for the
        ' positional forms. A destination format not listed here returns an empty string.
        Select Case sFormDest
            Case "AMD", "DMA"
                sFechaResult = Replace(sFechaResult, "-", "")
            Case "A/M/D", "D/M/A"
                sFechaResult = Replace(sFechaResult, "-", "/")
            Case "A.M.D", "D.M.A"
                sFechaResult = Replace(sFechaResult, "-", ".")
        End Select

        Return sFechaResult

    End Function

    ''' <summary>
    ''' Adds iNroDias days to a date given in sFormatOrigen and returns it in sFormatDestion, using
    ''' the same format names as Formatear_Fechas. An empty date returns an empty string.
    ''' </summary>
    Public Function Fechas_Sumar_Dias(ByVal sFechaOrigen As String, ByVal iNroDias As Int16, ByVal sFormatOrigen As String, ByVal sFormatDestion As String) As String
        Dim sDia As Int16, sMes As Int16, sAño As Int16
        Dim sFechaResult As String = ""
        Dim sFechaDDMMAAAA As String, s As String()
        Dim sFormOrg As String

        If sFechaOrigen = "" Then
            Return ""
        End If

        sFechaDDMMAAAA = sFechaOrigen
        sFechaDDMMAAAA = Replace(sFechaDDMMAAAA, "/", "-")
        sFechaDDMMAAAA = Replace(sFechaDDMMAAAA, ".", "-")
        sFormOrg = sFormatOrigen
        sFormOrg = Replace(sFormOrg, "/", "-")
        sFormOrg = Replace(sFormOrg, ".", "-")
        Select Case sFormOrg
            Case "AMD"
                sDia = Mid(sFechaDDMMAAAA, 7, 2)
                sMes = Mid(sFechaDDMMAAAA, 5, 2)
                sAño = Mid(sFechaDDMMAAAA, 1, 4)
            Case "DMA"
                sDia = Mid(sFechaDDMMAAAA, 1, 2)
                sMes = Mid(sFechaDDMMAAAA, 3, 2)
                sAño = Mid(sFechaDDMMAAAA, 5, 4)
            Case "A-M-D"
                s = Split(sFechaDDMMAAAA, "-")
                sDia = s(2)
                sMes = s(1)
                sAño = s(0)
            Case "D-M-A"
                s = Split(sFechaDDMMAAAA, "-")
                sDia = s(0)
                sMes = s(1)
                sAño = s(2)
        End Select
        ' DateSerial normalises an out-of-range day, so day 30 plus 5 in a 30-day month becomes
        ' day 5 of the next month, and a negative count moves backwards.
        sFechaDDMMAAAA = DateSerial(sAño, sMes, sDia + iNroDias)

        ' The Date is turned into text by the current culture's short date format and then read
        ' back as day/month/year, so this needs a culture that writes the day first with /, . or -
        ' separators.
        sFechaResult = Formatear_Fechas(sFechaDDMMAAAA, "D/M/A", sFormatDestion)

        Return sFechaResult

    End Function

    ''' <summary>
    ''' Returns the attribute fragment PETA="..." PGRAL="..." for the current competition and
    ''' matchday, from Datos_Compe and Datos_JOR.idJor. The lists come from the matchday events or
    ''' from the competition's template events, depending on the sport. It returns an empty string
    ''' if the query fails.
    ''' </summary>
    Public Function Get_Atributos_PETA_PGRAL() As String
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim iNroPrueba As Int16, drAux As DataRow, i As Int32
        Dim sAuxPE As String = "", sAuxPG As String = "", sCampoPrueba As String

        Get_Atributos_PETA_PGRAL = ""

        sAuxPG = ""
        sAuxPE = ""

        ' Sports 111 and 10 read the matchday's events, skipping rows with idEstado 100 or more.
        ' Sports 9 and 109 read the same table without the state filter. Sport 11 depends on its
        ' division, and every other sport reads the template by idCompeUnico.
        Select Case Datos_Compe.idDeporte
            Case 111
                sql = "SELECT * FROM CalendarioPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND idEstado < 100"
                sql = sql & " ORDER BY Orden"

                tbMySql = New DataTable
                Try
                    daMySql = New OdbcDataAdapter(sql, odbcMysql)
                    daMySql.Fill(tbMySql)
                    daMySql.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                daMySql = Nothing

                For i = 0 To tbMySql.Rows.Count - 1
                    ' Each id is sorted by its absolute value: above 100 goes to PGRAL, anything
                    ' else to PETA. For example, ids -3, 5, 101 and -104 give PETA="3,5"
                    ' PGRAL="101,104".
                    iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                    If iNroPrueba > 100 Then
                        If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                        sAuxPG = sAuxPG & Trim(iNroPrueba)
                    Else
                        If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                        sAuxPE = sAuxPE & Trim(iNroPrueba)
                    End If
                Next i

                tbMySql = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"

            Case 11
                Select Case Datos_Compe.Division
                    ' Division 100 is the remapped division 1 from Sacar_Datos_Competicion, and it
                    ' uses the per-matchday events like division 16.
                    Case 16, 100
                        sql = "SELECT * FROM CalendarioPruebas"
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                        sql = sql & "   AND idEstado < 100"
                        sql = sql & " ORDER BY Orden"

                        tbMySql = New DataTable
                        Try
                            daMySql = New OdbcDataAdapter(sql, odbcMysql)
                            daMySql.Fill(tbMySql)
                            daMySql.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        daMySql = Nothing

                        For i = 0 To tbMySql.Rows.Count - 1
                            iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                            If iNroPrueba > 100 Then
                                If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                                sAuxPG = sAuxPG & Trim(iNroPrueba)
                            Else
                                If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                                sAuxPE = sAuxPE & Trim(iNroPrueba)
                            End If
                        Next i

                        tbMySql = Nothing
                        Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"
                    ' Other sport-11 divisions use the template events. Ids 0 and 30, in either
                    ' sign, are excluded.
                    Case Else
                        sql = "SELECT * FROM CalendarioPruebasPlantilla"
                        sql = sql & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                        sql = sql & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                        sql = sql & " ORDER BY Orden"

                        tbMySql = New DataTable
                        Try
                            daMySql = New OdbcDataAdapter(sql, odbcMysql)
                            daMySql.Fill(tbMySql)
                            daMySql.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        daMySql = Nothing

                        For i = 0 To tbMySql.Rows.Count - 1
                            iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                            If iNroPrueba > 100 Then
                                If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                                sAuxPG = sAuxPG & Trim(iNroPrueba)
                            Else
                                If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                                sAuxPE = sAuxPE & Trim(iNroPrueba)
                            End If
                        Next i

                        tbMySql = Nothing
                        Select Case Datos_Compe.idDeporte
                            Case 10, 11
                                ' When the template has no id above 100, sport 11 falls back to
                                ' the PGRAL list 101,104.
                                If sAuxPG = "" Then sAuxPG = "101,104"
                        End Select

                        Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"
                End Select

            Case 10
                sql = "SELECT * FROM CalendarioPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND idEstado < 100"
                sql = sql & " ORDER BY Orden"

                tbMySql = New DataTable
                Try
                    daMySql = New OdbcDataAdapter(sql, odbcMysql)
                    daMySql.Fill(tbMySql)
                    daMySql.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                daMySql = Nothing

                For i = 0 To tbMySql.Rows.Count - 1
                    iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                    If iNroPrueba > 100 Then
                        If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                        sAuxPG = sAuxPG & Trim(iNroPrueba)
                    Else
                        If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                        sAuxPE = sAuxPE & Trim(iNroPrueba)
                    End If
                Next i

                tbMySql = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"

            Case 9, 109
                sql = "SELECT * FROM CalendarioPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & " ORDER BY Orden"

                tbMySql = New DataTable
                Try
                    daMySql = New OdbcDataAdapter(sql, odbcMysql)
                    daMySql.Fill(tbMySql)
                    daMySql.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                daMySql = Nothing

                For i = 0 To tbMySql.Rows.Count - 1
                    iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                    If iNroPrueba > 100 Then
                        If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                        sAuxPG = sAuxPG & Trim(iNroPrueba)
                    Else
                        If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                        sAuxPE = sAuxPE & Trim(iNroPrueba)
                    End If
                Next i

                tbMySql = Nothing
                Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"

            ' Sports without a case of their own use the template events, excluding ids 0 and 30
            ' and rows with idEstado 100 or more.
            Case Else
                sql = "SELECT * FROM CalendarioPruebasPlantilla"
                sql = sql & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                sql = sql & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                sql = sql & "   AND idEstado < 100"
                sql = sql & " ORDER BY Orden"

                tbMySql = New DataTable
                Try
                    daMySql = New OdbcDataAdapter(sql, odbcMysql)
                    daMySql.Fill(tbMySql)
                    daMySql.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                daMySql = Nothing

                For i = 0 To tbMySql.Rows.Count - 1
                    iNroPrueba = Math.Abs(tbMySql.Rows(i)("idPruebaUnico"))
                    If iNroPrueba > 100 Then
                        If Trim(sAuxPG) <> "" Then sAuxPG = sAuxPG & ","
                        sAuxPG = sAuxPG & Trim(iNroPrueba)
                    Else
                        If Trim(sAuxPE) <> "" Then sAuxPE = sAuxPE & ","
                        sAuxPE = sAuxPE & Trim(iNroPrueba)
                    End If
                Next i

                tbMySql = Nothing
                Select Case Datos_Compe.idDeporte
                    Case 10, 11
                        If sAuxPG = "" Then sAuxPG = "101,104"
                End Select

                Get_Atributos_PETA_PGRAL = " PETA=""" & sAuxPE & """ PGRAL=""" & sAuxPG & """"

        End Select

    End Function

    ''' <summary>
    ''' Returns the attribute fragment NFAS="..." NJOR="..." NGRU="..." for Datos_Compe. A nonzero
    ''' NJornadas gives a fixed single-phase answer. Otherwise the values are built as parallel
    ''' comma lists, one entry per phase of the competition.
    ''' </summary>
    Public Function Get_Atributos_NFAS_NJOR_NGRU() As String
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim i As Integer
        Dim sAuxFases As String, sAuxJornadas As String, sAuxGrupos As String

        Get_Atributos_NFAS_NJOR_NGRU = ""

        ' For example, NJornadas 38 gives NFAS="0" NJOR="38" NGRU="0" without querying the phases.
        If Datos_Compe.NJornadas <> 0 Then
            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=""0"" NJOR=""" & Trim(Datos_Compe.NJornadas) & """ NGRU=""0"""
        Else
            sAuxFases = ""
            sAuxJornadas = ""
            sAuxGrupos = ""
            sql = "SELECT * FROM CompeticionesFases "
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            sql = sql & " ORDER BY CodFase DESC"
            tbMySql = New DataTable
            Try
                daMySql = New OdbcDataAdapter(sql, odbcMysql)
                daMySql.Fill(tbMySql)
                daMySql.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            daMySql = Nothing
            ' Phases are listed from highest CodFase down, and the three lists keep the same
            ' order. For example, phase 2 (3 matchdays, TFases 3, NGrupos 0) and phase 1 (1
            ' matchday, TFases 1, NGrupos 0) give NFAS="2,1" NJOR="3,1" NGRU="1,0".
            For i = 0 To tbMySql.Rows.Count - 1
                If Trim(sAuxFases) <> "" Then sAuxFases = sAuxFases & ","
                sAuxFases = sAuxFases & Trim(tbMySql.Rows(i)("CodFase"))
                If Trim(sAuxJornadas) <> "" Then sAuxJornadas = sAuxJornadas & ","
                sAuxJornadas = sAuxJornadas & Trim(tbMySql.Rows(i)("NJornadas"))
                If Trim(sAuxGrupos) <> "" Then sAuxGrupos = sAuxGrupos & ","
                ' A phase of type 3 with no groups recorded is reported as one group. Every other
                ' type reports NGrupos as stored.
                Select Case tbMySql.Rows(i)("TFases")
                    Case 3
                        If tbMySql.Rows(i)("NGrupos") = 0 Then
                            sAuxGrupos = sAuxGrupos & "1"
                        Else
                            sAuxGrupos = sAuxGrupos & Trim(tbMySql.Rows(i)("NGrupos"))
                        End If
                    Case Else
                        sAuxGrupos = sAuxGrupos & Trim(tbMySql.Rows(i)("NGrupos"))
                End Select
            Next i
            tbMySql = Nothing

            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=""" & sAuxFases & """ NJOR=""" & sAuxJornadas & """ NGRU=""" & sAuxGrupos & """"

        End If

    End Function

    ''' <summary>
    ''' Reads one column, named by sCampo, of team iEqu and returns it trimmed as text. A missing
    ''' team, a NULL value or a failed query all return "0".
    ''' </summary>
    Public Function Get_Atributos_Equipos(ByVal iEqu As Integer, ByVal sCampo As String) As String
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable

        Get_Atributos_Equipos = "0"

        sql = "SELECT " & sCampo & " FROM Equipos"
        sql = sql & " WHERE idEquipo = " & iEqu.ToString

        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            If Not IsDBNull(tbMySql.Rows(0).Item(sCampo)) Then
                Get_Atributos_Equipos = Trim(tbMySql.Rows(0).Item(sCampo))
            Else
                Get_Atributos_Equipos = "0"
            End If
        Else
            Get_Atributos_Equipos = "0"
        End If

        tbMySql = Nothing

    End Function

    ''' <summary>
    ''' Returns the first character of the team's Grupo column, or an empty string when the team is
    ''' missing, Grupo is blank or the query fails.
    ''' </summary>
    Public Function Ver_Conferencia(ByVal iEqu As Integer) As String
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim sAux As String = "", sResult As String = sAux

        sql = "SELECT * FROM Equipos "
        sql = sql & " WHERE idEquipo = " & Trim(iEqu)
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return sResult
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            If Trim(tbMySql.Rows(0)("Grupo")) <> "" Then
                sAux = Mid(tbMySql.Rows(0)("Grupo"), 1, 1)
            End If

        End If
        tbMySql = Nothing

        sResult = sAux

        Return sResult

    End Function

    ''' <summary>
    ''' Fills the phase titles by phase code, where 1 is the final and higher codes are earlier
    ''' rounds up to 10. Array_Titulos_Fases needs at least 11 slots.
    ''' </summary>
    Public Sub Cargar_Fases()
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

    ''' <summary>
    ''' Resets the phase fields of Datos_JOR and then fills them from the phase iFas. Failures and
    ''' missing phases leave the zero and empty defaults in place.
    ''' </summary>
    Public Sub Get_Sacar_Tipo_de_Fase(ByVal iFas As Int16)
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable

        Datos_JOR.idTipoFas = 0
        Datos_JOR.iNroCLF = 0
        Datos_JOR.NGrupos = 0
        Datos_JOR.NVictorias = 0
        Datos_JOR.nbFase = ""

        sql = "SELECT TFases, NClasificados, NGrupos, NVictorias, DesFase FROM CompeticionesFases "
        ' The competition comes from Datos_Param.iCom, not from Datos_Compe, so Datos_Param must
        ' already be set.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND codFase = " & Trim(iFas)

        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            Datos_JOR.idTipoFas = tbMySql.Rows(0).Item("TFases")
            Datos_JOR.iNroCLF = tbMySql.Rows(0).Item("NClasificados")
            Datos_JOR.NGrupos = tbMySql.Rows(0).Item("NGrupos")
            Datos_JOR.NVictorias = tbMySql.Rows(0).Item("NVictorias")
            Datos_JOR.nbFase = tbMySql.Rows(0).Item("DesFase")
        End If
        tbMySql = Nothing

    End Sub

    ''' <summary>
    ''' Sets the global system, kit and call-up values for team iEqu in competition iCom. They
    ''' default to -1, kit 1 and no call-up when no row is found or the query fails.
    ''' </summary>
    Public Sub Get_Datos_Equipos_Temporadas(ByVal iCom As Integer, ByVal iEqu As Integer)
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable

        Datos_Equipo_idSistema = -1
        Datos_Equipo_idEquipacion = 1
        Datos_Equipo_Convocatoria = 0

        sql = "SELECT * FROM EquiposTemporadas"
        sql = sql & " WHERE idCompe = " & Trim(iCom)
        sql = sql & "   AND idEquipo = " & Trim(iEqu)
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            Datos_Equipo_idSistema = tbMySql.Rows(0).Item("idSistema")
            ' A kit number of 0 or less keeps the default kit 1.
            If tbMySql.Rows(0).Item("idEquipacion") > 0 Then
                Datos_Equipo_idEquipacion = tbMySql.Rows(0).Item("idEquipacion")
            End If
            ' The confirmed matchday is stored as phase times 100 plus matchday, compared against
            ' Datos_PAR from Sacar_Datos_Partido. For example, phase 2 and matchday 5 match a
            ' stored 205.
            If ((Datos_PAR.idJor + Datos_PAR.idFas * 100) = tbMySql.Rows(0).Item("JorFaseConfirmada")) Then
                Datos_Equipo_Convocatoria = 1
            End If
        End If
        tbMySql = Nothing

    End Sub

    ''' <summary>
    ''' Fills array_Equipacion with upper-case HTML colour codes for each garment of one kit of team
    ''' iEqu.
    ''' </summary>
    Public Sub Get_Datos_Equipaciones(ByVal iEqu As Integer, ByVal iEquipacion As Integer)
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim i As Integer

        ' ReDim gives slots 0 to 3 and clears earlier colours. Garments with no row stay Nothing,
        ' and an idPrenda outside 0 to 3 cannot be stored.
        ReDim array_Equipacion(3)

        sql = "SELECT * FROM Equipaciones"
        sql = sql & " WHERE idEquipo = " & Trim(iEqu)
        sql = sql & "   AND idEquipacion = " & Trim(iEquipacion)
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        daMySql = Nothing

        For i = 0 To tbMySql.Rows.Count - 1
            array_Equipacion(tbMySql.Rows(i).Item("idPrenda")) = UCase(tbMySql.Rows(i).Item("codColorHtml"))
        Next i
        tbMySql = Nothing

    End Sub

    ''' <summary>
    ''' Returns the short name for player idJugador from the dsJugadoresAbr cache built by
    ''' CargarAbrJugadoresDataset. It returns an empty string when not found or on error.
    ''' </summary>
    Public Function Get_Abr_Jugador(ByVal idJugador As Integer) As String
        Dim wRows() As DataRow, sAux As String = "", sCmp As String

        Try
            ' The cache names its id column idEquipo because of the alias in
            ' CargarAbrJugadoresDataset, so player ids are matched against that column.
            sCmp = "idEquipo = " & Trim(idJugador)
            wRows = dsJugadoresAbr.Tables(0).Select(sCmp)
            If wRows.Count > 0 Then
                sAux = Trim(wRows(0)("abrNombre"))
            End If
        Catch ex As Exception
            WriteLog("GetabrJugador, err: " & ex.ToString)
        End Try

        Get_Abr_Jugador = sAux

    End Function

    ''' <summary>
    ''' Finds the value of parameter nbParam in a string of name=value pairs separated by "##".
    ''' Quotes are dropped from both the name and the value.
    ''' </summary>
    Public Function GetCampoResultado(ByVal sParametrosRecord As String, ByVal nbParam As String) As String
        Dim sAux As String = ""
        Dim iPos As Int16, iPos1 As Int16, sNbPar As String, sVlPar As String

        If sParametrosRecord <> "" Then
            Dim s() As String
            ' Names are compared without case, and the first match wins. For example,
            ' "Cat1"="55"##"Cat2"="66" with nbParam "cat2" returns 66, and no match returns an
            ' empty string.
            s = Split(sParametrosRecord, "##")
            For i As Int16 = 0 To UBound(s)
                iPos1 = InStr(s(i), "=")
                If iPos1 <> 0 Then
                    sNbPar = Trim(Mid(s(i), 1, iPos1 - 1))
                    sNbPar = Replace(sNbPar, """", "")
                    sVlPar = Trim(Mid(s(i), iPos1 + 1))
                Else
                    sNbPar = ""
                    sVlPar = ""
                End If
                If UCase(sNbPar) = UCase(nbParam) Then
                    sAux = Replace(sVlPar, """", "")
                    Exit For
                End If
            Next i
        End If

        GetCampoResultado = sAux

    End Function

    ''' <summary>
    ''' Returns the highest matchday of competition idCompe whose fixtures have idEstado 7, or -1
    ''' when there is none or the query fails.
    ''' </summary>
    Public Function GetUltimaJornada(ByVal idCompe As Integer) As Integer
        Dim sAux As Integer = -1
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim sql As String

        '~~> Leer Última Jornada
        sql = "SELECT MAX(Jornada) as Jor FROM Calendario" & _
              " WHERE idCompe = " & Trim(idCompe) & _
              " AND idEstado = 7"
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return sAux
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            ' MAX over no rows still returns one row with a NULL value, so the NULL check is what
            ' yields -1 here.
            If Not IsDBNull(tbMySql.Rows(0).Item("Jor")) Then
                sAux = tbMySql.Rows(0).Item("Jor")
            End If
        End If
        tbMySql = Nothing

        GetUltimaJornada = sAux

    End Function

    ''' <summary>
    ''' Reads column sCol of competition idCompe as trimmed text. It returns an empty string for a
    ''' missing row, a NULL value or a failed query.
    ''' </summary>
    Public Function GetCampoCompeticion(ByVal idCompe As Integer, ByVal sCol As String) As String
        Dim sAux As String = ""
        Dim daMySql As OdbcDataAdapter
        Dim tbMySql As DataTable
        Dim sql As String

        sql = "SELECT " & sCol & " FROM Competiciones WHERE idCompe = " & Trim(idCompe)
        tbMySql = New DataTable
        Try
            daMySql = New OdbcDataAdapter(sql, odbcMysql)
            daMySql.Fill(tbMySql)
            daMySql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return sAux
        End Try
        daMySql = Nothing

        If tbMySql.Rows.Count > 0 Then
            If Not IsDBNull(tbMySql.Rows(0).Item(sCol)) Then
                sAux = Trim(tbMySql.Rows(0).Item(sCol))
            End If
        End If
        tbMySql = Nothing

        GetCampoCompeticion = sAux

    End Function

    ''' <summary>
    ''' Runs a non-query statement on the connection it is given. It returns an empty string on
    ''' success and the exception text on failure, so callers test the result instead of catching.
    ''' </summary>
    Public Function ExecuteSqlSentence(ByVal odbcMySqlTmp As Odbc.OdbcConnection, ByVal sqlSentence As String) As String
        Dim cmdOdbc As OdbcCommand
        Dim sAux As String = ""

        Try
            cmdOdbc = New OdbcCommand(sqlSentence, odbcMySqlTmp)
            Try
                cmdOdbc.ExecuteNonQuery()
            Catch ex As Exception
                sAux = ex.ToString
            End Try
            cmdOdbc = Nothing
        Catch ex As Exception
            sAux = ex.ToString
        End Try

        Return sAux

    End Function

    Public Function ANSI_To_UTF8(ByVal sAnsi As String) As String
        Dim sAux As String

        ' "&" must be replaced first, or the "&" in "&lt;" and "&gt;" would be escaped again.
        ' Double quotes become single quotes, so the text fits inside a double-quoted attribute.
        ' For example, A&B <"x"> becomes A&amp;B &lt;'x'&gt;. Only these characters change; no
        ' encoding conversion happens here.
        sAux = Replace(sAnsi, "&", "&amp;")
        sAux = Replace(sAux, "<", "&lt;")
        sAux = Replace(sAux, ">", "&gt;")
        sAux = Replace(sAux, """", "'")

        Return sAux

    End Function

    Public Function GetnbFicheroLog() As String
        Dim sAux As String = "", sDir As String, sAño As String, sMes As String, sDia As String, sFic As String

        sAño = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
        sMes = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
        sDia = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        sAux = sAño & sMes & sDia

        ' The log lives at c:\drasara\log\yyyymmdd\DraneVik.log. The day folder is
        ' created here so WriteLog can append to it.
        sDir = "\drasara\log\" & sAux
        CrearDirectoriosNecesarios("c:", sDir)

        sFic = "c:\drasara\log\" & sAux & "\DraneVik.log"

        Return sFic

    End Function

    ''' <summary>
    ''' Points FicheroLog at today's log file and returns True when that file does not exist yet,
    ''' which happens on the first call of a new day. In that case it writes a header line with the
    ''' machine name and version, which creates the file.
    ''' </summary>
    Public Function ComprobarSiCambioDeLog() As Boolean
        Dim sFic As String

        Try
            ComprobarSiCambioDeLog = False
            sFic = GetnbFicheroLog()
            ' FicheroLog must be set before WriteLog runs, so that the header goes into the new
            ' day's file rather than the previous one.
            FicheroLog = sFic
            If Not My.Computer.FileSystem.FileExists(RutaLocal(sFic)) Then
                ComprobarSiCambioDeLog = True
                WriteLog("**********  " & My.Computer.Name & "  *************" & "   Version = " & version)
            End If
            FicheroLog = sFic
        Catch ex As Exception
            ComprobarSiCambioDeLog = False
        End Try

    End Function

    ''' <summary>
    ''' Creates each missing level of szDir under the base sDiscoBase. A single level that fails is
    ''' skipped silently, and only unexpected errors are logged.
    ''' </summary>
    Public Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)
        Dim i As Int16, s As String()
        Dim sAux As String

        Try
            s = Split(szDir, "\")

            ' A base without a trailing backslash gets one, so "c:" with "\a\b" builds "c:\a" and
            ' then "c:\a\b".
            If Mid(sDiscoBase, Len(sDiscoBase), 1) <> "\" Then
                sAux = sDiscoBase & "\"
            Else
                sAux = sDiscoBase
            End If
            For i = 0 To s.Length - 1
                If Trim(s(i)) <> "" Then
                    sAux = sAux & s(i)
                    If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sAux)) Then
                        Try
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sAux))
                        Catch ex As Exception
                        End Try
                        sAux = sAux & "\"
                    Else
                        sAux = sAux & "\"
                    End If
                End If
            Next i
        Catch ex As Exception
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds dsJugadoresAbr with each player id and short name taking part in competition
    ''' idCompe, for Get_Abr_Jugador. Which columns are read depends on Datos_Compe.Division, so
    ''' Sacar_Datos_Competicion must run first.
    ''' </summary>
    Public Sub CargarAbrJugadoresDataset(ByVal idCompe As Integer, ByVal idCategoria As Integer)
        Dim daMySql As OdbcDataAdapter
        Dim sqlAbrJug As String = ""

        Try
            ' Division 2 reads both pairs of player columns, Division 1 reads only the first pair,
            ' and any other division leaves the query text empty.
            Select Case (Datos_Compe.Division - 1)
                Case 1
                    sqlAbrJug = "SELECT DISTINCT (CAL.idLoc) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlAbrJug &= " FROM Calendario CAL, Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idLoc > 0"
                    sqlAbrJug &= " AND JUG.idJugador = CAL.idLoc"
                    sqlAbrJug &= " UNION "
                    sqlAbrJug &= " SELECT DISTINCT (CAL.idVis) AS idEquipo, IFNULL(JUG.abrJugador,'') AS abrNombre FROM Calendario CAL, Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idVis > 0"
                    ' Visitors who also appear as home players are excluded here, and UNION
                    ' removes any remaining duplicate id and name pairs.
                    sqlAbrJug &= " AND idVis NOT IN (SELECT DISTINCT (idLoc) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlAbrJug &= " AND JUG.idJugador = CAL.idVis"

                    sqlAbrJug &= " UNION "
                    sqlAbrJug &= " SELECT DISTINCT (CAL.idLoc2) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlAbrJug &= " FROM Calendario CAL, Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idLoc2 > 0"
                    sqlAbrJug &= " AND JUG.idJugador = CAL.idLoc2"
                    sqlAbrJug &= " UNION "
                    sqlAbrJug &= " SELECT DISTINCT (CAL.idVis2) AS idEquipo,  IFNULL(JUG.abrJugador,'') AS abrNombre FROM Calendario CAL, Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idVis2 > 0"
                    sqlAbrJug &= " AND idVis2 NOT IN (SELECT DISTINCT (idLoc2) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlAbrJug &= " AND JUG.idJugador = CAL.idVis2"
                Case 0
                    sqlAbrJug = "SELECT DISTINCT (CAL.idLoc) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre"
                    sqlAbrJug &= " FROM Calendario CAL,  Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idLoc > 0"
                    sqlAbrJug &= " AND JUG.idJugador = CAL.idLoc"
                    sqlAbrJug &= " UNION "
                    sqlAbrJug &= " SELECT DISTINCT (CAL.idVis) AS idEquipo,  IFNULL(JUG.abrJugador, '') AS abrNombre  FROM Calendario CAL, Jugadores JUG"
                    sqlAbrJug &= " WHERE CAL.idCompe = " & Trim(idCompe)
                    sqlAbrJug &= " AND CAL.idVis > 0"
                    sqlAbrJug &= " AND idVis NOT IN (SELECT DISTINCT (idLoc) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & ")"
                    sqlAbrJug &= " AND  CAL.idVis = JUG.idJugador"
            End Select

            ' A new empty DataSet is assigned before the fill. If the fill fails, the cache has no
            ' tables, and Get_Abr_Jugador then logs an error and returns an empty string.
            dsJugadoresAbr = New DataSet
            Try
                daMySql = New OdbcDataAdapter(sqlAbrJug, odbcMysql)
                daMySql.Fill(dsJugadoresAbr)
                daMySql.Dispose()
            Catch ex As Exception
                WriteLog("CargarAbrJugadoresDataset, sql = " & sqlAbrJug & ". err= " & ex.ToString)
                Exit Sub
            End Try
            daMySql = Nothing
        Catch ex As Exception
            WriteLog("CargarAbrJugadoresDataset,  err= " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every named country with its international code into dsPaises, which Get_Pais_COI
    ''' searches.
    ''' </summary>
    Public Sub CargarPaisesDataset()
        Dim daMySql As OdbcDataAdapter
        Dim sqlPaises As String

        Try
            ' PaisINT is aliased to PaCoi because Get_Pais_COI reads the column by that name.
            sqlPaises = "SELECT Pais, PaisINT as PaCoi FROM Paises WHERE Pais <> ''"

            ' As with the player cache, a failed fill leaves dsPaises with no tables, so
            ' Get_Pais_COI logs an error and returns an empty string.
            dsPaises = New DataSet
            Try
                daMySql = New OdbcDataAdapter(sqlPaises, odbcMysql)
                daMySql.Fill(dsPaises)
                daMySql.Dispose()
            Catch ex As Exception
                WriteLog("CargarPaisesDataset, sql = " & sqlPaises & ". err= " & ex.ToString)
                Exit Sub
            End Try
            daMySql = Nothing
        Catch ex As Exception
            WriteLog("CargarPaisesDataset,  err= " & ex.ToString)
        End Try
    End Sub


End Module
